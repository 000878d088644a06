/*
 * Page class with two working handlers: Button2_Click opens AddSubComp.aspx in a modal dialog, and
 * gvData_RowCreated gives grid data rows hover coloring. Page_Load, setData, Button6_Click and
 * Menu1_MenuItemClick have empty bodies.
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
    public partial class ScrapMoldStruct : System.Web.UI.Page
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
                    e.Row.Attributes.Add("onmouseover", "aa=this.style.backgroundColor;this.style.backgroundColor='#B7B7B7';");
                    e.Row.Attributes.Add("onmouseout", "this.style.backgroundColor=aa;");
                }
            }
            catch
            {
            }
        }


        protected void Button2_Click(object sender, EventArgs e)
        {
            //跳轉至子組入庫畫面
            string url = "/basicInfo/AddSubComp.aspx";
            // Page.RegisterStartupScript emits the string unchanged, which is why it carries its
            // own script tags; the dialog receives an empty string as its arguments.
            Page.RegisterStartupScript("open ", " <script> window.showModalDialog( ' " + url + " ','','dialogWidth=1000px;dialogHeight=900px')</script> ");
        }
        protected void Button6_Click(object sender, EventArgs e)
        {

        }
        protected void Menu1_MenuItemClick(object sender, MenuEventArgs e)
        {

        }
        protected void DropDownList2_SelectedIndexChanged(object sender, EventArgs e)
        {
            string a = e.ToString();
        }
    }
}
