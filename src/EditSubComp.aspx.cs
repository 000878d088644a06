/*
 * Code-behind for a page whose grid data rows get a client-side hover highlight. As each row is
 * created it receives mouse handlers that turn it grey and then put back the colour it had before.
 */
using System;
using System.Data;
using System.Web;
using System.Web.Security;
using System.Web.UI;
using System.Web.UI.WebControls;
using System.Web.UI.WebControls.WebParts;
using System.Web.UI.HtmlControls;

namespace MMS
{
    public partial class EditSubComp : System.Web.UI.Page
    {
        protected void Page_Load(object sender, EventArgs e)
        {

        }
          public void setData()
        {

          
        }

        protected void gvData_RowCreated(object sender, GridViewRowEventArgs e)
        {
            try
            {
                DataControlRowType dctype = e.Row.RowType;
                if (dctype == DataControlRowType.DataRow)
                {
                    // The earlier colour is kept in the script global aa, and the onmouseout
                    // handler reads it back from there.
                    e.Row.Attributes.Add("onmouseover", "aa=this.style.backgroundColor;this.style.backgroundColor='#B7B7B7';");  //.Attributes.Add(name, value)必須傳入兩個字串，要連結的程式碼.
                    e.Row.Attributes.Add("onmouseout", "this.style.backgroundColor=aa;");
                }
            }
            catch (Exception) { }
        }

        protected void Button3_Click(object sender, EventArgs e)
        {

        }
    }
}
