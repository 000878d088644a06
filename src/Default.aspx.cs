/*
 * Builds the signed-in user's menu and welcome text, or sends the parent window to the login page
 * when no UserID is in session. BindMenu fetches the permitted menu rows once per session and
 * caches them under SiteMaster:Menu. It turns them into nested ul/li/span elements inside
 * accordion1, with MenulistString recursing for deeper levels. UserName_Display shows the first
 * field of the user info from the same service, and logout clears the session, cached menu
 * included.
 */
using System;
using System.Linq;
using System.Web;
using System.Web.UI;
using System.Web.UI.WebControls;
using Systex.Common;
using System.Data;
using System.Web.UI.HtmlControls;

namespace MMS
{
    public class Default : System.Web.UI.Page
    {
        protected HtmlForm form1;
        protected LinkButton Lnk_Btn_Manage;
        protected LinkButton Lnk_Btn_Help;
        protected LinkButton Lnk_Btn_Logout;
        protected Label lbl_Welcome;
        protected HtmlGenericControl accordion1;

        protected void Page_Load(object sender, EventArgs e)
        {
            // Without UserID the menu and name are skipped, since both call
            // Session["UserID"].ToString(); the script moves the parent window, but this response
            // still finishes rendering.
            if (Session["UserID"] == null)
            {
                Session.Clear();
                Response.Write("<script>parent.window.location.href='../Login.aspx'</script>");
            }
            else
            {
                BindMenu();
                UserName_Display();
            }

        }

        /// <summary> 
        /// 绑定菜单 
        /// </summary> 
        private void BindMenu()
        {
            string MsgID = "";
            try
            {
                MMS.GSEO.CommonMenuService cms = new MMS.GSEO.CommonMenuService();
                DataTable dt = null;//用户可访问的菜单项。 
                // If the service returns null the key stays null, so the next load asks again and
                // no menu is built.
                if (Session["SiteMaster:Menu"] == null)
                {
                    Session["SiteMaster:Menu"] = cms.GetAuthorityMenuList("MMS_NEW", Session["UserID"].ToString(), ref MsgID);
                    dt = (DataTable)Session["SiteMaster:Menu"];
                }
                else
                {
                    dt = (DataTable)Session["SiteMaster:Menu"];
                }
                if (dt != null)
                {

                    string lang = (string)Session["SysLang"];
                    HtmlGenericControl tree1 = new HtmlGenericControl("ul");//菜单的根节点。 
                    tree1.ID = "tree1";
                    //将此根节点中，属性"MENU_PID=0"的节点，即第一层次的菜单项挑出来。 
                    DataRow[] drs = dt.Select(string.Format("MENU_PID='{0}'", "0"));
                    for (int i = 0; i < drs.Length; i++)
                    {
                        DataRow dr = drs[i];

                        HtmlGenericControl li = new HtmlGenericControl("li");//第一层次的菜单项。 
                        HtmlGenericControl span = new HtmlGenericControl("span");//作为菜单项的链接。 

                        // MENU_NM holds two names split by '-': for "A-B", en-US shows B and any
                        // other language, null included, shows A; a name without '-' throws, and
                        // the catch ends the whole menu.
                        span.InnerText = lang == "en-US" ? dr["MENU_NM"].ToString().Split('-')[1] : dr["MENU_NM"].ToString().Split('-')[0];
                        li.Attributes.Add("isexpand", "false");
                        li.Controls.Add(span);
                        //如果此菜单项有子菜单项。 
                        if (dt.Select(string.Format("MENU_PID='{0}'", dr["MENU_ID"].ToString())).Length != 0)
                        {
                            //生成子层次的菜单项。 
                            li.Controls.Add(MenulistString(dt, dr["MENU_ID"].ToString()));
                        }
                        else//如果此菜单项没有子菜单项。 
                        {
                            li.Attributes.Add("class", "first");//为其添加一个class属性。 
                        }
                        tree1.Controls.Add(li);
                    }
                    // The tree is attached only after every item is built, so an exception midway
                    // leaves accordion1 empty.
                    accordion1.Controls.Add(tree1);
                }
            }
            catch (Exception ex)
            {
                // MsgID holds whatever the service put in through ref, or an empty string if it
                // set nothing.
                Response.Write("<script>alert('" + MsgID + "')</script>");
            }
        }

        /// <summary> 
        /// 将子菜单项组织成一个字符串返回 
        /// </summary> 
        /// <param name="dt">数据源表</param> 
        /// <param name="menuId">菜单ID</param> 
        /// <returns>字符串</returns> 
        public HtmlGenericControl MenulistString(DataTable dt, string menuId)
        {
            // Builds one ul per call, with a li for each row whose MENU_PID equals menuId, and
            // recurses into any child that has rows of its own. Recursion ends only at rows that
            // no other row names as parent, so the MENU_PID links must form a tree. Nested items
            // get no isexpand or class attribute.
            HtmlGenericControl ul = new HtmlGenericControl("ul");//菜单的根节点。 
            string lang = (string)Session["SysLang"];
            //将本菜单项下的所有子菜单项挑出来。 
            DataRow[] drs = dt.Select(string.Format("MENU_PID='{0}'", menuId));
            for (int i = 0; i < drs.Length; i++)
            {
                DataRow dr = drs[i];
                HtmlGenericControl li = new HtmlGenericControl("li");//此菜单项。 
                HtmlGenericControl span = new HtmlGenericControl("span");//作为菜单项的弹出链接。 
                ul.Controls.Add(li);

                // Rows with # or an empty URL get no url attribute.
                if (dr["MENU_URL"].ToString() != "#" && dr["MENU_URL"].ToString() != "")
                    li.Attributes.Add("url", dr["MENU_URL"].ToString());

                span.InnerText = lang == "en-US" ? dr["MENU_NM"].ToString().Split('-')[1] : dr["MENU_NM"].ToString().Split('-')[0];

                li.Controls.Add(span);
                //如果此菜单项有子菜单项，则进行递归调用。 
                if (dt.Select(string.Format("MENU_PID='{0}'", dr["MENU_ID"].ToString())).Length != 0)
                {
                    li.Controls.Add(MenulistString(dt, dr["MENU_ID"].ToString()));
                }
            }
            return ul;
        }


        /// <summary>
        /// For a reply "Name,x" from GetUserInfo the label reads Welcome Name; a null reply throws
        /// and lands in the catch, leaving the label unchanged.
        /// </summary>
        private void UserName_Display()
        {
            string MsgID = "";
            string retStr = "";
            try
            {
                MMS.GSEO.CommonMenuService cms = new MMS.GSEO.CommonMenuService();
                retStr = cms.GetUserInfo(Session["UserID"].ToString(), ref MsgID);
                string[] strarr = retStr.Split(',');
                lbl_Welcome.Text = "Welcome " + strarr[0];
            }
            catch (Exception ex)
            {
                Response.Write("<script>alert('" + MsgID + "')</script>");

            }
        }

        protected void Lnk_Btn_Logout_Click(object sender, EventArgs e)
        {
            // Clear drops every key, the cached menu included, then Abandon ends the session;
            // Redirect ends this response.
            Session.Clear();
            Session.Abandon();
            Response.Redirect("~/Login.aspx");
        }

        protected void Lnk_Btn_Help_Click(object sender, EventArgs e)
        {

        }
    }
}
