/*
 * Declares the server controls of a page whose load, setData and Button3 handlers have empty
 * bodies. The only working logic is gvData_RowCreated, which adds client-side hover highlighting
 * to the data rows of a grid.
 */
using System;
using System.Web;
using System.Web.UI;
using System.Web.UI.WebControls;

namespace MMS
{
    public class CoreOutStationInfo : System.Web.UI.Page
    {
        protected System.Web.UI.HtmlControls.HtmlHead Head1;
        protected System.Web.UI.HtmlControls.HtmlForm form1;
        protected System.Web.UI.WebControls.TextBox txtMachine1;
        protected System.Web.UI.WebControls.DropDownList DropDownList1;
        protected System.Web.UI.WebControls.TextBox txtMachine2;
        protected System.Web.UI.WebControls.DropDownList ddlMRouteName;
        protected System.Web.UI.WebControls.TextBox txtMachine3;
        protected System.Web.UI.WebControls.TextBox txtMachine4;
        protected System.Web.UI.WebControls.Button Button5;
        protected System.Web.UI.WebControls.TextBox txtMachine5;
        protected System.Web.UI.WebControls.Button Button1;
        protected System.Web.UI.WebControls.Button Button2;
        protected System.Web.UI.WebControls.Button Button3;
        protected System.Web.UI.WebControls.Button Button4;

        protected void Page_Load(object sender, EventArgs e)
        {

        }

        public void setData()
        {

        }


        /// <summary>
        /// Header, footer and pager rows return early, so only data rows get the script.
        /// onmouseover saves the current background in the page-global script variable aa before
        /// applying the highlight colour. onmouseout restores the colour from aa, so the two
        /// attributes depend on each other. Any exception while adding them is caught and ignored,
        /// leaving the row without highlighting.
        /// </summary>
        protected void gvData_RowCreated(object sender, GridViewRowEventArgs e)
        {
            try
            {
                DataControlRowType type = e.Row.RowType;
                if (type != DataControlRowType.DataRow)
                {
                    return;
                }
                e.Row.Attributes.Add("onmouseover", "aa=this.style.backgroundColor;this.style.backgroundColor='#B7B7B7';");
                e.Row.Attributes.Add("onmouseout", "this.style.backgroundColor=aa;");
            }
            catch (Exception exception)
            {

            }
        }

        protected void Button3_Click(object sender, EventArgs e)
        {

        }


    }
}
