/*
 * Lists equipment records in a sortable, paged grid. BindGvData loads every record through
 * EquipDetailBLL into Session["EQPInfoList"], builds a "column direction" sort string from the
 * grid's SortExpression and SortDirection attributes, and passes a copy of the session table to
 * QueryLikeCondition with the paging control's index and size. gvData_Sorting and page moves from
 * UpdatePanel1_AJAXRefresh repeat that step on the session table. The Add button opens
 * AddCoreEquipMT.aspx in a modal dialog, and data rows get hover coloring and a double-click that
 * opens SingleMoldInfo.aspx for that row's number. getMoldStatus maps status codes to names
 * through the static StatusTable that GetStatusDic fills.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using System.Web;
using System.Web.UI;
using System.Web.UI.WebControls;
using Pat.MMSBLL;

namespace MMS
{
    public partial class CoreEquipMT : PageBase
    {
        /// <summary>
        /// Holds a sort specification such as "PROPERTYID" or "PROPERTYID DESC", not a row filter;
        /// as an instance field it starts empty on every request and is set by BindGvData or
        /// gvData_Sorting before use.
        /// </summary>
        public string rowFilter = "";
        public static bool fromQueryFlag;
        /// <summary>
        /// Static, so one dictionary is shared by every request and user of this page class;
        /// GetStatusDic swaps in a new dictionary as a whole, and getMoldStatus only reads it.
        /// </summary>
        public static Dictionary<string, string> StatusTable = new Dictionary<string, string>();
        protected void Page_Load(object sender, EventArgs e)
        {
            if (!IsPostBack)
            {
                string SysLang = (string)Session["SysLang"];
                Response.Expires = -1;
                InitControl();
                BindGvData(false);
            }

        }


        private void InitControl()
        {
            MasterFunctionControlBarMMS.AddButton.Visible = true;
            MasterFunctionControlBarMMS.ExcelButton.Visible = false;
            MasterFunctionControlBarMMS.SaveButton.Visible = true;
            MasterFunctionControlBarMMS.ReturnButton.Visible = true;
            MasterFunctionControlBarMMS.EditButton.Visible = true;
            MasterFunctionControlBarMMS.ReturnButton.ToolTip = "撤销";
            MasterFunctionControlBarMMS.FunctionTitleText = "模具基本资料维护";
        }

        protected override void OnInit(EventArgs e)
        {
            // The handler is attached on every request, before base.OnInit, because event
            // subscriptions are not kept between requests and the Click raised on a postback needs
            // a listener.
            MasterFunctionControlBarMMS.AddButton.Click += AddButton_Click;
            base.OnInit(e);
        }
        /// <summary>
        /// Bind Gridview All Data
        /// </summary>
        private void BindGvData(bool sIsQuery)
        {
            // With sIsQuery true nothing is fetched: dt stays an empty table, and the list already
            // held in Session["EQPInfoList"] is what gets paged.
            IsQuery = sIsQuery;
            DataTable dt = new DataTable();
            if (IsQuery == true)
            {
            }
            else
            {
                dt = EquipDetailBLL.QueryAllEquipInfo();
                Session["EQPInfoList"] = dt;
            }
            string sortExpression = gvData.Attributes["SortExpression"];
            string sortDirection = gvData.Attributes["SortDirection"];

            if (!string.IsNullOrEmpty(sortExpression) && !string.IsNullOrEmpty(sortDirection))
            {
                rowFilter = string.Format("{0} {1}", sortExpression, sortDirection);

            }
            else
            {
                rowFilter = string.Format("{0}", "PROPERTYID");

            }


            // The list BindGvData(false) kept in the session; Page_Load binds it first.
            DataTable dataSource = (DataTable)Session["EQPInfoList"];
            // Copy() gives QueryLikeCondition its own duplicate, so the session table keeps its
            // full contents across calls; TotalRecordCount is filled through ref, and dt2 is the
            // page to show, or null.
            DataTable dt2 = QueryLikeCondition(dataSource.Copy(), rowFilter, ucPaging.PageIndex, ucPaging.PageSize, ref TotalRecordCount);
            if (dt2 == null)
            {
                // On a null page the paging control is given zero for index, record count and page
                // count, and gvData is not rebound.
                ucPaging.BindUI(gvData.ID, dt, 0, 0, 0);
            }
            else
            {
                // Page count is record count divided by page size, rounded up: 45 records at 10
                // per page gives 45 % 10 = 5, so 4 + 1 = 5 pages, while 40 records gives exactly
                // 4. PageSize is a divisor here, so it must be above zero.
                TotalPageCount = (TotalRecordCount % ucPaging.PageSize == 0 ? (TotalRecordCount / ucPaging.PageSize) : (TotalRecordCount / ucPaging.PageSize) + 1);
                ucPaging.BindUI(gvData.ID, dt, ucPaging.PageIndex, TotalRecordCount, TotalPageCount);

                gvData.DataSource = dt2;
                gvData.DataBind();
            }
        }

        /// <summary>
        /// 新增
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void AddButton_Click(object sender, ImageClickEventArgs e)
        {
            string script = "window.showModalDialog('AddCoreEquipMT.aspx',window,'dialogTop=100px;dialogLeft=300px;dialogWidth=800px;dialogHeight=580px;');";
            ScriptManager.RegisterStartupScript(this, base.GetType(), "myscript", script, true);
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
            if (sortExpression == gvData.Attributes["SortExpression"])
            {
                // Clicking the same column again flips the direction: with "PROPERTYID" and "ASC"
                // stored, a second click on PROPERTYID gives "DESC"; clicking a different column
                // starts again at "ASC".
                sortDirection = gvData.Attributes["SortDirection"].ToString() == sortDirection ? "DESC" : "ASC";
            }
            gvData.Attributes["SortExpression"] = sortExpression;
            gvData.Attributes["SortDirection"] = sortDirection;

            if (!string.IsNullOrEmpty(sortExpression) && !string.IsNullOrEmpty(sortDirection))
            {
                rowFilter = string.Format("{0} {1}", sortExpression, sortDirection);

            }
            // Loads the equipment table when the session holds none.
            DataTable dataSource = (DataTable)Session["EQPInfoList"];
            if (dataSource == null)
            {
                dataSource = EquipDetailBLL.QueryAllEquipInfo();
                Session["EQPInfoList"] = dataSource;
            }
            // Sorting keeps ucPaging.PageIndex as it is, so the newly ordered list is shown at the
            // page the user was already on.
            DataTable dt = QueryLikeCondition(dataSource.Copy(), rowFilter, ucPaging.PageIndex, ucPaging.PageSize, ref TotalRecordCount);
            if (dt == null)
            {
                ucPaging.BindUI(gvData.ID, dataSource, 0, 0, 0);
            }
            else
            {
                TotalPageCount = (TotalRecordCount % ucPaging.PageSize == 0 ? (TotalRecordCount / ucPaging.PageSize) : (TotalRecordCount / ucPaging.PageSize) + 1);
                ucPaging.BindUI(gvData.ID, dataSource, ucPaging.PageIndex, TotalRecordCount, TotalPageCount);

                gvData.DataSource = dt;
                gvData.DataBind();
            }

        }
        protected void UpdatePanel1_AJAXRefresh(object sender, EventArgs e)
        {
            WebControl objDropDownList = null;
            SelteRia.UserControl.GridPagingControl objGridPagingControl = null;

            // The sender's runtime type name identifies the paging control; only its events
            // trigger a rebind, and any other sender is only cast to WebControl.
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
                // Always rebinds in non-query mode, so each page move reloads the full equipment
                // list into the session before paging; any exception is swallowed and nothing is
                // reported.
                BindGvData(false);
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
                    // The color in effect before hovering is kept in the page-global script
                    // variable aa and written back on mouseout; #B7B7B7 is the hover color.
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

            // On a row without a ckSelect checkbox or btnModify button the lookup yields null, the
            // call throws, and the empty catch leaves that row without click handlers.
            try
            {
                cb.Attributes.Add("onclick", "ChangeGet(" + cb.ClientID + ")");
                string mno = ((Button)(e.Row.FindControl("btnModify"))).CommandArgument;
                // Replacing apostrophes keeps the number from closing the single-quoted script
                // string: a number A'1 ends up as A%271 in the query string.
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
            // Blank codes return at once, and a null code throws at Trim. Codes are trimmed before
            // lookup, so " A " finds the key "A"; unknown codes give the empty string.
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
        /// Keys are the trimmed CODE column values, as in MoldInfoList.GetStatusDic.
        /// </summary>
        public void GetStatusDic(DataTable table)
        {
            Dictionary<string, string> statusDic = new Dictionary<string, string>();
            // q yields CODENAME in row order while i walks table.Rows in step, so each name is
            // paired with its own row's CODE; rows (" A ", "X") and ("A", "Y") produce only "A"
            // mapped to "X".
            IEnumerable<string> q = from row in table.AsEnumerable()
                                    select row.Field<string>("CODENAME");
            int i = 0;
            foreach (string element in q)
            {
                string code = table.Rows[i]["CODE"].ToString().Trim();
                if (!statusDic.ContainsKey(code))
                {
                    statusDic.Add(code, element);
                }
                i++;
            }
            StatusTable = statusDic;
        }
    }
}
