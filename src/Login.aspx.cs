/*
 * Checks a user's credentials for the MMS_NEW system through CommonMenuService. On success, it
 * stores the user ID, system ID and chosen language in session state and redirects to
 * Default.aspx; on failure, it shows the Chinese error text in a browser alert.
 */
using System;
using System.Web;
using System.Web.Security;
using System.Web.UI;
using System.Web.UI.WebControls;
using System.Web.UI.WebControls.WebParts;
using System.Web.UI.HtmlControls;
using MMS.GSEO;

namespace MMS
{
    public partial class Login : System.Web.UI.Page
    {
        /// <summary>
        /// Passed as the system ID to the authority check, and saved in session after a successful
        /// login.
        /// </summary>
        private string sysId = "MMS_NEW";

        protected void Page_Load(object sender, EventArgs e)
        {
        }
        protected void btnLoginIn_Click1(object sender, EventArgs e)
        {            
            ErrMsg errMsg = new ErrMsg();
            string userId = tbUserID.Text.Trim();
            string pwd = tbPassword.Text.Trim();
            string sLang = this.rbtCulture.SelectedValue;
            CommonMenuService sev = new CommonMenuService();

            // LoginAuthority fills errMsg through the ref parameter, and the failure branch
            // displays that object's Chinese text.
            if (sev.LoginAuthority(sysId, userId, pwd, ref errMsg, MsgLan.ZH))
            {

                Session["UserID"] = userId;
                Session["SysId"] = sysId;
                Session["SysLang"] = sLang;

                if (Session["SysLang"] != null)
                {
                    // The culture name is the selected radio item's value; CreateSpecificCulture
                    // and the CultureInfo constructor throw CultureNotFoundException for a name
                    // they do not recognise.
                    System.Threading.Thread.CurrentThread.CurrentCulture = System.Globalization.CultureInfo.CreateSpecificCulture(Session["SysLang"].ToString());
                    System.Threading.Thread.CurrentThread.CurrentUICulture = new System.Globalization.CultureInfo(Session["SysLang"].ToString());
                }
                else
                {
                    System.Threading.Thread.CurrentThread.CurrentUICulture = System.Globalization.CultureInfo.CreateSpecificCulture("zh-CN");
                    System.Threading.Thread.CurrentThread.CurrentCulture = System.Globalization.CultureInfo.CreateSpecificCulture("zh-CN");
                }

                this.Page.Response.Redirect("Default.aspx");
            }
            else
            {
                ClientScript.RegisterStartupScript(this.GetType(), "login", "<script>alert('" + errMsg.MsgZH + "')</script>");
            }
        }
    }
}
