/*
 * Lists molds in a sortable, paged grid with cascading filters. On first load it fills the product
 * and status drop-downs, builds StatusTable from the status codes and binds every mold; choosing a
 * product refills the version list and then the category list, and the query button fetches molds
 * matching the four selections. BindGvData stores each result in Session["MoldInfoList"] and pages
 * a copy of it with a sort string taken from the grid's attributes; gvData_Sorting and page moves
 * work from that session table, page moves re-running the filter when ViewState records query
 * mode. Rows get hover coloring, a checkbox handler and a double-click that opens
 * SingleMoldInfo.aspx in a modal dialog.
 */
using System;
using System.Collections;
using System.Data;
using System.Linq;
using System.Web;
using System.Web.Security;
using System.Web.UI;
using System.Web.UI.HtmlControls;
using System.Web.UI.WebControls;
using System.Web.UI.WebControls.WebParts;
using Pat.MMSBLL;
using System.Collections.Generic;

namespace MMS
{
    public partial class MoldInfoList : Pat.MMSBLL.PageBase
    {
        /// <summary>
        /// Holds the sort specification, for example "MoldCode DESC", that BindGvData or
        /// gvData_Sorting passes to QueryLikeCondition; it starts empty on each request.
        /// </summary>
        public string rowFilter = "";
        /// <summary>
        /// Static, so all users share one status dictionary; BindMoldStatus refills it on each
        /// first load of the page.
        /// </summary>
        public static Dictionary<string, string> StatusTable = new Dictionary<string, string>();
        /// <summary>
        /// Static as well; paging reads the query mode from the page's own ViewState instead.
        /// </summary>
        public static bool fromQueryFlag;

        protected void Page_Load(object sender, EventArgs e)
        {
            if (!IsPostBack)
            {
                Response.Expires = -1;
                InitControl();
                BindProduct();
                // Status codes are loaded before the grid is bound, so StatusTable already holds
                // them when BindGvData runs.
                BindMoldStatus();
                fromQueryFlag = false;
                BindGvData(fromQueryFlag);
            }
        }
        protected void chkAll_CheckedChanged(object sender, EventArgs e)
        {
            // Copies the header's ckAllCheck state to every row's ckSelect.
            for (int i = 0; i < gvMoldList.Rows.Count; i++)
            {
                ((CheckBox)(gvMoldList.Rows[i].FindControl("ckSelect"))).Checked = ((CheckBox)(gvMoldList.HeaderRow.FindControl("ckAllCheck"))).Checked;
            }
        }
        public void ControlAllCheckStatus(bool CheckFlag)
        {
            for (int i = 0; i < gvMoldList.Rows.Count; i++)
            {
                ((CheckBox)(gvMoldList.Rows[i].FindControl("ckSelect"))).Checked = CheckFlag;
            }
        }
        //初始化按鈕
        private void InitControl()
        {
            MasterFunctionControlBarMMS.AddButton.Visible = true;
            MasterFunctionControlBarMMS.ExcelButton.Visible = false;
            MasterFunctionControlBarMMS.ReturnButton.Visible = true;
            MasterFunctionControlBarMMS.ReturnButton.ToolTip = "撤销";
            MasterFunctionControlBarMMS.FunctionTitleText = "模具基本资料维护";
        }
        protected override void OnInit(EventArgs e)
        {
            MasterFunctionControlBarMMS.AddButton.Click += AddButton_Click;
            MasterFunctionControlBarMMS.ReturnButton.Click += ReturnButton_Click;
            base.OnInit(e);
        }
        private void ReturnButton_Click(object sender, ImageClickEventArgs e)
        {
            // The Return button only clears the row checkboxes; the grid's data and the filter
            // selections stay as they are.
            ControlAllCheckStatus(false);
        }
        /// <summary>
        /// 新增
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void AddButton_Click(object sender, ImageClickEventArgs e)
        {

            // Leaves this page for SingleMoldInfo.aspx, by an absolute path and without a mold
            // number.
            Response.Redirect("/BasicInfo/SingleMoldInfo.aspx");

        }

        /// <summary>
        /// 產品型號
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        protected void ddlProduct_SelectedIndexChanged(object sender, EventArgs e)
        {
            ddlMold.Items.Clear();
            ddlFanNo.Items.Clear();
            // Both child lists are emptied first, so an empty product leaves them empty; the ALL
            // item has the value "ALL", not "", and goes on to the query with that value.
            if (ddlProduct.SelectedValue == "") return;
            DataTable dtM = BasicBLL.QueryMoldByProduct(ddlProduct.SelectedValue);
            if (dtM != null && dtM.Rows.Count > 0)
            {
                ddlMold.Items.Clear();
                ddlMold.DataSource = dtM;
                ddlMold.DataTextField = "MOLDVER";
                ddlMold.DataValueField = "MOLDVER";
                ddlMold.DataBind();
                // ALL is appended after the bound versions here, while BindProduct inserts it at
                // the top; BindMoldCategory then fills ddlFanNo for the version the list now
                // selects, which is the first bound one.
                ddlMold.Items.Add(new ListItem("ALL", "ALL"));
                BindMoldCategory();
            }
        }
        /// <summary>
        /// 版號
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        protected void ddlMold_SelectedIndexChanged(object sender, EventArgs e)
        {
            ddlFanNo.Items.Clear();
            // Needs both a product and a version; if the query returns no rows, ddlFanNo stays
            // empty, without even an ALL item.
            if (ddlMold.SelectedValue == "" || ddlProduct.SelectedValue == "") return;
            DataTable dtC = BasicBLL.QueryMoldCategoryByProductAndMold(ddlProduct.SelectedValue, ddlMold.SelectedValue);
            if (dtC != null && dtC.Rows.Count > 0)
            {
                ddlFanNo.Items.Clear();
                ddlFanNo.DataSource = dtC;
                ddlFanNo.DataTextField = "MOLDCATEGORY";
                ddlFanNo.DataValueField = "MOLDCATEGORY";
                ddlFanNo.DataBind();
                ddlFanNo.Items.Add(new ListItem("ALL", "ALL"));
            }
        }
        /// <summary>
        /// Bind Gridview All Data
        /// </summary>
        private void BindGvData(bool sIsQuery)
        {
            IsQuery = sIsQuery;
            DataTable dt = new DataTable();
            if (IsQuery == true)
            {
                // Each ALL choice becomes an empty string: with product P1 and everything else on
                // ALL, the call receives ("P1", "", "", ""). ddlStatus.Text is the selected CODE
                // value, not the status name.
                dt = MoldBasisBLL.QueryConditionMoldInfo(ddlProduct.Text == "ALL" ? ""
                                                                        : ddlProduct.Text,
                                                  ddlMold.Text == "ALL" ? "" : ddlMold.Text,
                                                  ddlFanNo.Text == "ALL" ? "" : ddlFanNo.Text,
                                                  ddlStatus.Text == "ALL" ? "" : ddlStatus.Text);
                // Both branches store their result in Session["MoldInfoList"], which
                // gvData_Sorting then pages without querying again.
                Session["MoldInfoList"] = dt;
            }
            else
            {
                dt = MoldBasisBLL.QueryAllMoldInfo();
                Session["MoldInfoList"] = dt;
            }
            string sortExpression = gvMoldList.Attributes["SortExpression"];
            string sortDirection = gvMoldList.Attributes["SortDirection"];

            if (!string.IsNullOrEmpty(sortExpression) && !string.IsNullOrEmpty(sortDirection))
            {
                rowFilter = string.Format("{0} {1}", sortExpression, sortDirection);

            }
            else
            {
                // The default order is MoldCode descending until the user clicks a column header.
                rowFilter = string.Format("{0} {1}", "MoldCode", "DESC");
            }

            DataTable dataSource = (DataTable)Session["MoldInfoList"];
            // Copy() keeps the session table unchanged by QueryLikeCondition, which returns the
            // page to show, or null, and sets TotalRecordCount through ref.
            DataTable dt2 = QueryLikeCondition(dataSource.Copy(), rowFilter, ucPaging.PageIndex, ucPaging.PageSize, ref TotalRecordCount);
            if (dt2 == null)
            {
                ucPaging.BindUI(gvMoldList.ID, dt, 0, 0, 0);
            }
            else
            {
                // Rounds up: 21 records at 10 per page gives 21 % 10 = 1, so 2 + 1 = 3 pages.
                // PageSize is the divisor and must be above zero.
                TotalPageCount = (TotalRecordCount % ucPaging.PageSize == 0 ? (TotalRecordCount / ucPaging.PageSize) : (TotalRecordCount / ucPaging.PageSize) + 1);
                ucPaging.BindUI(gvMoldList.ID, dt, ucPaging.PageIndex, TotalRecordCount, TotalPageCount);

                gvMoldList.DataSource = dt2;
                gvMoldList.DataBind();
            }
        }
        /// <summary>
        /// Bind Product
        /// </summary>
        private void BindProduct()
        {
            DataTable dtT = BasicBLL.QueryProduct();
            ddlProduct.Items.Clear();
            ddlProduct.DataSource = dtT;
            ddlProduct.DataTextField = "MODELNO";
            ddlProduct.DataValueField = "MODELNO";
            ddlProduct.DataBind();
            // Inserting ALL at index 0 makes it the selected item after binding; ddlMold and
            // ddlFanNo start holding only ALL until a product is chosen.
            ddlProduct.Items.Insert(0, new ListItem("ALL", "ALL"));

            ddlMold.Items.Insert(0, new ListItem("ALL", "ALL"));
            ddlFanNo.Items.Insert(0, new ListItem("ALL", "ALL"));
        }
        /// <summary>
        /// 綁定模具狀態
        /// </summary>
        private void BindMoldStatus()
        {
            DataTable dt = MoldBasisBLL.BindMoldStatus();
            // GetStatusDic reads the same table that then feeds ddlStatus, whose values are CODE
            // and texts CODENAME, so the drop-down and getMoldStatus use the same codes.
            GetStatusDic(dt);
            ddlStatus.Items.Clear();
            ddlStatus.DataSource = dt;
            ddlStatus.DataTextField = "CODENAME";
            ddlStatus.DataValueField = "CODE";
            ddlStatus.DataBind();
            ddlStatus.Items.Insert(0, new ListItem("ALL", "ALL"));
        }

        private void BindMoldCategory()
        {
            ddlFanNo.Items.Clear();
            // Runs right after ddlMold is rebound, with its first bound version selected; unlike
            // ddlMold_SelectedIndexChanged it binds even an empty result, so ALL is added at the
            // top even when no categories come back.
            if (ddlMold.SelectedValue == "" || ddlProduct.SelectedValue == "") return;
            DataTable dtC = BasicBLL.QueryMoldCategoryByProductAndMold(ddlProduct.SelectedValue, ddlMold.SelectedValue);
            ddlFanNo.Items.Clear();
            ddlFanNo.DataSource = dtC;
            ddlFanNo.DataTextField = "MOLDCATEGORY";
            ddlFanNo.DataValueField = "MOLDCATEGORY";
            ddlFanNo.DataBind();
            ddlFanNo.Items.Insert(0, new ListItem("ALL", "ALL"));
        }

        /// <summary>
        /// Sort Gridview  DataSource
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        protected void gvData_Sorting(object sender, GridViewSortEventArgs e)
        {
            string sortExpression = e.SortExpression.ToString();
            string sortDirection = "ASC";
            if (sortExpression == gvMoldList.Attributes["SortExpression"])
            {
                // A second click on the same column flips the direction: MoldCode with ASC stored
                // becomes DESC, and a new column starts at ASC. Before any click SortExpression is
                // null, so the first click gives ASC.
                sortDirection = gvMoldList.Attributes["SortDirection"].ToString() == sortDirection ? "DESC" : "ASC";
            }
            gvMoldList.Attributes["SortExpression"] = sortExpression;
            gvMoldList.Attributes["SortDirection"] = sortDirection;

            if (!string.IsNullOrEmpty(sortExpression) && !string.IsNullOrEmpty(sortDirection))
            {
                rowFilter = string.Format("{0} {1}", sortExpression, sortDirection);

            }
            // Uses the list BindGvData left in Session["MoldInfoList"], so the sort applies to the
            // current result, filtered or not, without querying again.
            DataTable dataSource = (DataTable)Session["MoldInfoList"];
            DataTable dt = QueryLikeCondition(dataSource.Copy(), rowFilter, ucPaging.PageIndex, ucPaging.PageSize, ref TotalRecordCount);
            if (dt == null)
            {
                ucPaging.BindUI(gvMoldList.ID, dataSource, 0, 0, 0);
            }
            else
            {
                TotalPageCount = (TotalRecordCount % ucPaging.PageSize == 0 ? (TotalRecordCount / ucPaging.PageSize) : (TotalRecordCount / ucPaging.PageSize) + 1);
                ucPaging.BindUI(gvMoldList.ID, dataSource, ucPaging.PageIndex, TotalRecordCount, TotalPageCount);

                gvMoldList.DataSource = dt;
                gvMoldList.DataBind();
            }

        }
        protected void UpdatePanel1_AJAXRefresh(object sender, EventArgs e)
        {
            WebControl objDropDownList = null;
            SelteRia.UserControl.GridPagingControl objGridPagingControl = null;

            // Only the paging control, recognised by the sender's runtime type name, triggers a
            // rebind; other senders are only cast.
            if (sender.GetType().ToString() == "ASP.usercontrol_gridpagingcontrol_ascx")
            {
                objGridPagingControl = (SelteRia.UserControl.GridPagingControl)sender;
                onDataTableMovePaged();
            }
            else
            {
                objDropDownList = (WebControl)sender;
            }


        }
        /// <summary>
        /// change page index
        /// </summary>
        private void onDataTableMovePaged()
        {
            try
            {
                // A missing or non-bool ViewState value counts as false, so before any query each
                // page move reloads all molds; exceptions are swallowed.
                BindGvData(ViewState["fromQueryFlag"] is bool && (bool)ViewState["fromQueryFlag"]);
            }
            catch
            {
            }
        }
        /// <summary>
        /// Add Color When Mouse For to gvData_MouseStyle()
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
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
                    // Keeps the row's prior color in the page-global script variable aa and puts
                    // it back on mouseout.
                    e.Row.Attributes.Add("onmouseover", "aa=this.style.backgroundColor;this.style.backgroundColor='#B7B7B7';");
                    e.Row.Attributes.Add("onmouseout", "this.style.backgroundColor=aa;");
                }
            }
            catch
            {
            }
        }
        /// <summary>
        /// Set Mouse Double Click For Event
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        protected void gvData_RowDataBound(object sender, GridViewRowEventArgs e)
        {
            CheckBox cb = e.Row.FindControl("ckSelect") as CheckBox;

            try
            {
                // A row missing ckSelect or btnModify throws here, and the empty catch leaves it
                // without the click and double-click handlers.
                cb.Attributes.Add("onclick", "ChangeGet(" + cb.ClientID + ")");
                string mno = ((Button)(e.Row.FindControl("btnModify"))).CommandArgument;
                // The mold number from the Modify button is URL-encoded into the dialog URL.
                string script = "window.showModalDialog('SingleMoldInfo.aspx?Mno=" + HttpUtility.UrlEncode(mno).Replace("'", "%27") + "',window,'dialogTop=100px;dialogLeft=300px;dialogWidth=950px;dialogHeight=800px;');";
                e.Row.Attributes.Add("ondblclick", "javascript:" + script);
            }
            catch
            {
            }
        }
        /// <summary>
        /// 返回模具状态
        /// </summary>
        /// <param name="iStatusCode"></param>
        /// <returns></returns>
        public string getMoldStatus(string iStatusCode)
        {
            string sStatusName = "";
            // Blank codes return at once and a null code throws at Trim; trimming lets " A " match
            // the key "A", and unknown codes give the empty string.
            if (iStatusCode.Trim().Length < 1) return "";

            Dictionary<string, string> statusDic = StatusTable;
            if (statusDic.Count > 0)
            {
                if (statusDic.ContainsKey(iStatusCode.Trim()))
                    sStatusName = statusDic[iStatusCode.Trim()];
            }
            return sStatusName;
        }
        /// <summary>
        /// Keys are the trimmed CODE column values of each row; the first name for a code is kept.
        /// </summary>
        public void GetStatusDic(DataTable table)
        {
            Dictionary<string, string> statusDic = new Dictionary<string, string>();
            IEnumerable<string> q = from row in table.AsEnumerable()
                                    select row.Field<string>("CODENAME");
            int i = 0;
            // q yields CODENAME in row order while i indexes table.Rows in step, pairing each name
            // with its own row's CODE; rows (" A ", "X") and ("A", "Y") produce only "A" mapped to
            // "X".
            foreach (string element in q)
            {
                // Skips a code already present, so duplicates keep the first name.
                string code = table.Rows[i]["CODE"].ToString().Trim();
                if (!statusDic.ContainsKey(code))
                {
                    statusDic.Add(code, element);
                }
                i++;
            }
            StatusTable = statusDic;
        }
        protected void btnQuery_Click(object sender, ImageClickEventArgs e)
        {
            // Records query mode in this page's ViewState, so later paging re-runs this filter
            // with this user's current drop-down values.
            ViewState["fromQueryFlag"] = true;
            // BindGvData(true) reads the drop-downs and overwrites Session["MoldInfoList"], so
            // later sorts work on the filtered rows.
            BindGvData(true);
        }
    }
}
