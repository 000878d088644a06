/*
 * Code-behind for a page whose only working server logic highlights grid data rows in grey while
 * the mouse is over them. The load handler, setData and the button click handler are empty.
 */
using System;
using System.Data;
using System.Web;
using System.Web.Security;
using System.Web.UI;
using System.Web.UI.HtmlControls;
using System.Web.UI.WebControls;
using System.Web.UI.WebControls.WebParts;

namespace MMS
{
    public partial class AddSubComp : System.Web.UI.Page
    {
        protected void Page_Load(object sender, EventArgs e)
        {
        }
        public void setData()
        {
        }
        #region gvData_RowCreated
        protected void gvData_RowCreated(object sender, GridViewRowEventArgs e)
        {
            try
            {
                // Only data rows get the mouse handlers, so header, footer and pager rows keep
                // their own styling.
                switch (e.Row.RowType)
                {
                    case DataControlRowType.DataRow:
                        // On mouseover the row's current colour is saved in the page-global script
                        // variable aa. On mouseout it is restored from aa, so each row returns to
                        // its own alternating or selected colour.
                        e.Row.Attributes.Add("onmouseover", "aa=this.style.backgroundColor;this.style.backgroundColor='#B7B7B7';");
                        e.Row.Attributes.Add("onmouseout", "this.style.backgroundColor=aa;");
                        break;
                }
            }
            catch (Exception ed)
            {

            }
        }
        #endregion gvData_RowCreated

        protected void Button3_Click(object sender, EventArgs e)
        {
        }
    }
}
