/*
 * Code-behind for a page whose only server logic shades grid data rows grey under the mouse
 * pointer. The load, setData and button click handlers are empty.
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
    public partial class MoldOutStockInfo : System.Web.UI.Page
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
                // Only data rows are given handlers; the header and other row types are left
                // alone.
                switch (e.Row.RowType)
                {
                    case DataControlRowType.DataRow:
                        // The original colour is parked in the global script variable aa so that
                        // mouseout can put it back, which keeps alternating row colours intact.
                        e.Row.Attributes.Add("onmouseover", "aa=this.style.backgroundColor;this.style.backgroundColor='#B7B7B7';");
                        e.Row.Attributes.Add("onmouseout", "this.style.backgroundColor=aa;");
                        break;
                }
            }
            catch (Exception ed)
            {

            }
        }

        protected void Button3_Click(object sender, EventArgs e)
        {
        }
    }
}
