/*
 * Code-behind for a page whose only working server logic is a grey hover highlight on grid data
 * rows. The load handler, setData and the button click handler do nothing.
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
    public partial class CoreInStationInfo : System.Web.UI.Page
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
                // Only the DataRow case adds handlers; other row types fall through the switch
                // unchanged.
                switch (e.Row.RowType)
                {
                    case DataControlRowType.DataRow:
                        // The row's colour is kept in the script variable aa and restored on
                        // mouseout, so alternating row colours survive the highlight.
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
