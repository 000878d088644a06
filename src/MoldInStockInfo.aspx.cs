/*
 * Gives each data row of the gvData grid a mouse-hover highlight as the row is created.
 */
using System;
using System.Data;
using System.Web.Security;
using System.Web.UI;
using System.Web.UI.HtmlControls;
using System.Web.UI.WebControls;
using System.Web.UI.WebControls.WebParts;
using Pat.MMSModel;
using Pat.MMSBLL;
using MMS.GSEO;
using System.Data.SqlClient;

namespace MMS
{
    public partial class MoldInStockInfo : System.Web.UI.Page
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
                DataControlRowType type = e.Row.RowType;
                // Header, footer and pager rows get no highlight.
                if (type != DataControlRowType.DataRow)
                {
                    return;
                }
                 
                // onmouseover saves the row's current background in the page-level script variable
                // aa before painting the row gray, and onmouseout restores the background from aa.
                e.Row.Attributes.Add("onmouseover", "aa=this.style.backgroundColor;this.style.backgroundColor='#B7B7B7';");
                e.Row.Attributes.Add("onmouseout", "this.style.backgroundColor=aa;");

            }
            catch (Exception)
            {
            }
        }


        protected void Button3_Click(object sender, EventArgs e)
        {

        }
    }
}
