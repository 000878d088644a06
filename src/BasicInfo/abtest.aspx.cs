/*
 * Loads mold records through MoldBasisBLL.QueryConditionMoldInfo into the gvData grid and keeps
 * the result table in session under MoldInfoList. The first non-postback load queries with an
 * empty product, and Button1 queries again with the txtProduct text.
 */
using System;
using System.Web;
using System.Web.UI;
using System.Web.UI.WebControls;
using System.Data;
using System.Data.SqlClient;
using Pat.MMSBLL;


namespace MMS.BasicInfo
{
    public partial class abtest : System.Web.UI.Page
    {
        protected void Page_Load(object sender, EventArgs e)
        {
            if (!IsPostBack)
            {
                BindGvData(true,"");
            }
        }
        private void BindGvData(bool sIsQuery,string product)
        {
            if (sIsQuery)
            {
                DataTable dtTemp = new DataTable();
                // Only the product filter is passed; the other three criteria are empty strings.
                dtTemp = Pat.MMSBLL.MoldBasisBLL.QueryConditionMoldInfo(product,"","","");

                Session["MoldInfoList"] = dtTemp;

            }
            else
            {
                DataTable dtTemp = new DataTable();
                dtTemp = Pat.MMSBLL.MoldBasisBLL.QueryAllMoldInfo();
                Session["MoldInfoList"] = dtTemp;

            }
            // The grid binds from the session entry just stored, so each query replaces the cached
            // table.
            gvData.DataSource = (DataTable)Session["MoldInfoList"];
            gvData.DataBind();

        }

        protected void Button1_Click(object sender, EventArgs e)
        {
            BindGvData(true,txtProduct.Text);
        }
    }
}
