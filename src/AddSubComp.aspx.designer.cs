namespace MMS
{
    public partial class AddSubComp
    {
        protected global::System.Web.UI.HtmlControls.HtmlHead Head1;
        protected global::System.Web.UI.HtmlControls.HtmlForm form1;
        protected global::System.Web.UI.WebControls.TextBox txtMachine2;
        protected global::System.Web.UI.WebControls.TextBox txtMachine3;
        protected global::System.Web.UI.WebControls.TextBox txtMachine1;
        protected global::System.Web.UI.WebControls.DropDownList ddlMRouteName;
        protected global::System.Web.UI.WebControls.Menu Menu1;
        protected global::System.Web.UI.WebControls.MultiView MultiView1;
        protected global::System.Web.UI.WebControls.View View1;
        protected global::System.Web.UI.WebControls.View View2;
        protected global::System.Web.UI.WebControls.Button Button3;
        protected global::System.Web.UI.WebControls.Button Button4;
    }
}
