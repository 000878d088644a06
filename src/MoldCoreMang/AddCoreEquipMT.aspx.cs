/*
 * Fills a form for recording equipment and cutter use. On the first request it sets the date, the
 * equipment list and two knife lists, and later postbacks respond to changes in those selections.
 * The equipment query result is kept in ViewState through dtEqpInfo, so the equipment handler can
 * look up name, manufacturer and model without querying again. The knife-count list decides
 * whether one or both knife drop-downs are shown.
 */
using System;
using System.Data;
using System.Web;
using System.Web.Security;
using System.Web.UI;
using System.Web.UI.WebControls;
using System.Web.UI.WebControls.WebParts;
using System.Web.UI.HtmlControls;
using Pat.MMSModel;
using Pat.MMSBLL;

namespace MMS.MoldCoreMang
{
    public partial class AddCoreEquipMT : System.Web.UI.Page
    {
        /// <summary>
        /// The DataTable is serialized into ViewState, so it travels with the page on every
        /// postback; it is null until BindEqpNo has run.
        /// </summary>
        private DataTable dtEqpInfo
        {
            get { return (DataTable)ViewState["dtEqpInfo"]; }
            set { ViewState["dtEqpInfo"] = value; }
        }
        protected void Page_Load(object sender, EventArgs e)
        {
            if (!IsPostBack)
            {
                // Uses a fixed yyyy-MM-dd pattern, so the text does not depend on the culture's
                // short-date format.
                txtDate.Text = DateTime.Now.ToString("yyyy-MM-dd");
                //查询设备代码
                BindEqpNo();
                //查询刀号
                BindKnifeNo();
            }
        }
        /// <summary>
        /// 查询设备信息
        /// </summary>
        private void BindEqpNo()
        {
            dtEqpInfo = EquipDetailBLL.QueryAllEqpID_Manufacturer_Name();
            if (dtEqpInfo.Rows.Count > 0)
            {
                ddlEqpNo.Items.Clear();
                ddlEqpNo.DataSource = dtEqpInfo;
                ddlEqpNo.DataTextField = "PropertyID";
                ddlEqpNo.DataValueField = "PropertyID";
                ddlEqpNo.DataBind();
                // A blank first item lets the list start with no equipment chosen; when the query
                // returns no rows, the list is left untouched.
                ddlEqpNo.Items.Insert(0, new ListItem("", ""));
            }
        }
        /// <summary>
        /// 查询刀号
        /// </summary>
        private void BindKnifeNo()
        {
            DataTable dt = CoreKniftBLL.QueryAllKniftNo();
            if (dt != null && dt.Rows.Count > 0)
            {
                ddlKnifeNo1.Items.Clear();
                // The same table feeds both knife lists, and each list gets its own blank first
                // item.
                ddlKnifeNo1.DataSource = dt;
                ddlKnifeNo1.DataTextField = "KniftCode";
                ddlKnifeNo1.DataValueField = "KniftCode";
                ddlKnifeNo1.DataBind();
                ddlKnifeNo1.Items.Insert(0, new ListItem("", ""));

                ddlKnifeNo2.Items.Clear();
                ddlKnifeNo2.DataSource = dt;
                ddlKnifeNo2.DataTextField = "KniftCode";
                ddlKnifeNo2.DataValueField = "KniftCode";
                ddlKnifeNo2.DataBind();
                ddlKnifeNo2.Items.Insert(0, new ListItem("", ""));
            }
        }

        protected void ddlKnifeNum_SelectedIndexChanged(object sender, EventArgs e)
        {
            // Values other than "1" and "2" leave the visibility of the knife panels as it was.
            if (ddlKnifeNum.SelectedValue == "1")
            {
                divKnifeNo1.Visible = true;
                divKnifeNo2.Visible = false;
            }
            else if (ddlKnifeNum.SelectedValue == "2")
            {
                divKnifeNo1.Visible = true;
                divKnifeNo2.Visible = true;
            }
        }

        protected void ddlEqpNo_SelectedIndexChanged(object sender, EventArgs e)
        {
            // Single quotes are doubled to escape them inside the DataTable.Select filter, so A'1
            // becomes PropertyID='A''1'.
            DataRow[] rows = dtEqpInfo.Select("PropertyID='" + ddlEqpNo.SelectedValue.Replace("'", "''") + "'");
            if (rows.Length > 0)
            {
                // Columns 0, 1 and 2 are read as name, manufacturer and model, so the query must
                // return them in that order; when nothing matches, for example the blank item, the
                // boxes keep their old text.
                txtEqpName.Text = rows[0][0].ToString();
                txtEqpManufacturer.Text = rows[0][1].ToString();
                txtEqpModel.Text = rows[0][2].ToString();
            }
        }

        protected void btnSave_Click(object sender, EventArgs e)
        {

        }
    }
}
