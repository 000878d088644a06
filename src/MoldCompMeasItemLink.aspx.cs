/*
 * Page class whose only behaviour is hover coloring on grid rows: gvData_RowCreated adds mouse
 * handlers to data rows, while Page_Load and setData have empty bodies.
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
    public partial class MoldCompMeasItemLink : System.Web.UI.Page
    {
        protected void Page_Load(object sender, EventArgs e)
        {

        }

        public void setData() { 
        
        }

        protected void gvData_RowCreated(object sender, GridViewRowEventArgs e)
        {
            try
            {
                DataControlRowType type = e.Row.RowType;
                if (type != DataControlRowType.DataRow)
                {
                }
                else
                {
                    // The row's color before hovering is saved in the page-global script variable
                    // aa and restored on mouseout.
                    e.Row.Attributes.Add("onmouseover", "aa=this.style.backgroundColor;this.style.backgroundColor='#B7B7B7';");
                    e.Row.Attributes.Add("onmouseout", "this.style.backgroundColor=aa;");
                }
            }
            catch
            {
            }
        }
    }
}
