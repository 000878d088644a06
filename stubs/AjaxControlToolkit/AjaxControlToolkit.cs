// Stand-in for the two AjaxControlToolkit controls the site's markup uses (the toolkit is not served by the
// package registry here): ToolkitScriptManager, a plain ScriptManager, and FilteredTextBoxExtender, which
// lets only the characters of its filter type into its target text box, on the client.
using System;
using System.Text;
using System.Web;
using System.Web.UI;

namespace AjaxControlToolkit
{
    /// <summary>The page's script manager (UpdatePanels and startup scripts work through it).</summary>
    public class ToolkitScriptManager : ScriptManager
    {
    }

    /// <summary>Which characters a FilteredTextBoxExtender lets in; combine with commas in markup.</summary>
    [Flags]
    public enum FilterTypes
    {
        Custom = 1,
        Numbers = 2,
        UppercaseLetters = 4,
        LowercaseLetters = 8
    }

    /// <summary>Keeps every character that its FilterType does not allow out of the TargetControlID text box.</summary>
    public class FilteredTextBoxExtender : Control
    {
        public string TargetControlID { get; set; }

        public FilterTypes FilterType { get; set; } = FilterTypes.Custom;

        /// <summary>The characters let in when FilterType includes Custom.</summary>
        public string ValidChars { get; set; } = "";

        protected override void OnPreRender(EventArgs e)
        {
            base.OnPreRender(e);
            Control target = NamingContainer.FindControl(TargetControlID);
            if (target == null || !target.Visible) return;

            StringBuilder allowed = new StringBuilder();
            if ((FilterType & FilterTypes.Numbers) != 0) allowed.Append("0123456789");
            if ((FilterType & FilterTypes.UppercaseLetters) != 0) allowed.Append("ABCDEFGHIJKLMNOPQRSTUVWXYZ");
            if ((FilterType & FilterTypes.LowercaseLetters) != 0) allowed.Append("abcdefghijklmnopqrstuvwxyz");
            if ((FilterType & FilterTypes.Custom) != 0) allowed.Append(ValidChars);

            // Typed characters are refused on keypress; pasted or dropped text is cleaned on input.
            string script = "(function(){var t=document.getElementById('" + target.ClientID + "'),ok='"
                + HttpUtility.JavaScriptStringEncode(allowed.ToString()) + "';if(!t)return;"
                + "t.onkeypress=function(e){e=e||window.event;var c=e.charCode||e.keyCode;"
                + "return c<32||e.ctrlKey||e.altKey||ok.indexOf(String.fromCharCode(c))>=0;};"
                + "t.oninput=function(){var v=t.value,r='';for(var i=0;i<v.length;i++)if(ok.indexOf(v.charAt(i))>=0)r+=v.charAt(i);if(r!==v)t.value=r;};})();";
            if (ScriptManager.GetCurrent(Page) != null)
                ScriptManager.RegisterStartupScript(this, typeof(FilteredTextBoxExtender), ClientID, script, true);
            else
                Page.ClientScript.RegisterStartupScript(typeof(FilteredTextBoxExtender), ClientID, script, true);
        }
    }
}
