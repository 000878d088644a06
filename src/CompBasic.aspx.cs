/*
 * Lists mold spare-part records in a paged, sortable grid and lets the user filter them, open one
 * for editing, add a new one or delete the checked ones. On first load it sets up the toolbar,
 * fills the model-number, part-name and status drop-downs, and then binds every record. The query
 * button and paging postbacks rebind through the search fields instead. Each bind stores its full
 * result in Session under "CompInfoList", and sorting re-sorts that stored table rather than
 * querying again. Sort column and direction are kept in the grid's Attributes, and checked rows
 * are found by re-reading each row's check box and hidden system number.
 */
using System;using System.Collections.Generic;using System.Linq;using System.Web;
using System.Web.UI;using System.Web.UI.WebControls;
using Pat.MMSBLL;
using Systex.Common;
using System.Data;
using System.Configuration;

namespace MMS
{
    public partial class ComponentsListInfo : PageBase
    {
        #region private variables

        //存储零件状态名称
        public static Dictionary<string, string> StatusTable = new Dictionary<string, string>();
        #endregion


        #region Page functions

        /// <summary>
        /// Only the first request does the setup; on later postbacks the drop-downs and grid keep
        /// their posted state, and rebinding is left to the event handlers.
        /// </summary>
        protected void Page_Load(object sender, EventArgs e)
        {
            if (!IsPostBack)
            {
                // An expiry of -1 marks the response as already expired, so the browser fetches
                // the page again instead of showing a cached copy.
                Response.Expires = -1;
                InitControl();
                BindProduct();
                BindCompNameList();
                // Status codes are loaded into StatusTable here, before the first grid bind.
                BindCompStatus();
                // false loads every record through QueryAllCompInfo, so the search fields play no
                // part on first load.
                BindGvData(false);
            }
        }

        /// <summary>
        /// Shows the add, delete, return and edit toolbar buttons, hides the Excel button, and sets
        /// fixed texts for the return button's tooltip and the bar's title.
        /// </summary>
        void InitControl()
        {
            this.MasterFunctionControlBarMMS.AddButton.Visible = true;
            this.MasterFunctionControlBarMMS.ExcelButton.Visible = false;
            this.MasterFunctionControlBarMMS.DeleteButton.Visible = true;
            this.MasterFunctionControlBarMMS.ReturnButton.Visible = true;
            this.MasterFunctionControlBarMMS.EditButton.Visible = true;
            this.MasterFunctionControlBarMMS.ReturnButton.ToolTip = "撤销";
            this.MasterFunctionControlBarMMS.FunctionTitleText = "模具零配件资料维护";
        }

        /// <summary>
        /// Handlers are attached in OnInit, before postback events are raised, so toolbar clicks
        /// reach this page on every postback.
        /// </summary>
        protected override void OnInit(EventArgs e)
        {
            this.MasterFunctionControlBarMMS.AddButton.Click += new System.Web.UI.ImageClickEventHandler(this.NewCreateButton_Click);
            this.MasterFunctionControlBarMMS.EditButton.Click += new System.Web.UI.ImageClickEventHandler(this.EditButton_Click);
            this.MasterFunctionControlBarMMS.DeleteButton.Click += new ImageClickEventHandler(DeleteButton_Click);
            base.OnInit(e);
        }

        //点击编辑
        public void EditButton_Click(object sender, EventArgs e)
        {
            Dictionary<int, string> _Dic = GetCheckedDic();
            // Exactly one checked row is required; with zero or several rows checked, the click
            // only clears all check boxes.
            if (_Dic.Count != 1)
            {
                ControlAllCheckStatus(false);
            }
            else
            {
                foreach (KeyValuePair<int, string> kvp in _Dic)
                {
                    //行号为key，零件系统编号为value
                    string _SysValue = kvp.Value;
                    
                    // The dialog page receives the row's system number in its query string.
                    string _Script = "window.showModalDialog('AddCavSubComp.aspx?SysNo=" + _SysValue + "'" + ",window,'dialogTop=100px;dialogLeft=300px;dialogWidth=800px;dialogHeight=600px;');";                   
                    // The script is registered under the fixed key "myscript", so only one such
                    // startup script runs after this postback.
                    ScriptManager.RegisterStartupScript(this, GetType(), "myscript", _Script, true);
                }
                // Checks are cleared afterwards, so the next action starts from an empty
                // selection.
                ControlAllCheckStatus(false);
            }
        }

        //点击删除
        public void DeleteButton_Click(object sender, EventArgs e)
        {
            // Keys are grid row indexes on the current page, so the status label is read from that
            // same row, for every checked row before any delete rebinds the grid.
            Dictionary<int, string> _Dic = GetCheckedDic();
            Dictionary<int, string> _StatusDic = _Dic.ToDictionary(kvp => kvp.Key, kvp => ((Label)this.gvCompsList.Rows[kvp.Key].FindControl("lblStatusCode")).Text);
            if (_Dic.Count > 0)
            {
                foreach (KeyValuePair<int, string> kvp in _Dic)
                {
                    string _SysNo = kvp.Value   ;

                    // A row with an empty status label is skipped, with neither a warning nor a
                    // delete.
                    string _statuscode = _StatusDic[kvp.Key];
                    if (_statuscode.Length > 0)
                    {
                        // The label text is parsed as a 16-bit integer, and non-numeric text
                        // throws. Code 2 blocks deletion; any other code goes on to delete. For
                        // example, "2" warns and clears the checks, while "1" calls
                        // DeleteCompData.
                        int num = Convert.ToInt16(_statuscode);
                        if (num == 2)//状态为使用中
                        {
                            WriteClientMessageForAjax(this.Page, MessageType.Warning, "零配件状态使用中则不可删除!!!");
                            ControlAllCheckStatus(false);
                            // continue moves on to the remaining checked rows, so one in-use part
                            // does not stop the others from being deleted.
                            continue;
                        }

                        //删除明细 和  抬头
                        if (CompBasisBLL.DeleteCompData(_SysNo, GetLoginUser()))
                        {
                            WriteClientMessageForAjax(this.Page, MessageType.Success, "删除成功!!!");
                            // After each successful delete, the grid is rebound with the
                            // unfiltered full list, not the last query.
                            BindGvData(false);
                        }

                    }
                }               
            }    
        }

        //点击新增
        public void NewCreateButton_Click(object sender, EventArgs e)
        {
            // A new part is created on a full page of AddCavSubComp, while edits open the same
            // page as a modal dialog with SysNo.
            Response.Redirect("/BasicInfo/AddCavSubComp.aspx");
        }

        #endregion
        /// <summary>
        /// Builds the filtered list from the search fields. A drop-down set to "ALL" and a laser
        /// code of "*" both become empty strings, and the status value is trimmed. On an exception
        /// the message is shown in the client and the empty table created above is returned.
        /// </summary>
        public DataTable QueryResult()
        {
            DataTable result = new DataTable();
            try
            {
                string _ModelNo = "";
                string _ModelVer = "";
                string _LaserCode = "";
                string ComponentName = "";
                string _Status  = "";

                if (!ddlModelNo.SelectedValue.Equals("ALL"))
                {
                    _ModelNo = ddlModelNo.SelectedValue;
                }

                if (!ddlModelVer .SelectedValue.Equals("ALL"))
                {
                    _ModelVer = ddlModelVer.SelectedValue;
                }

                if (!ddlCompName.SelectedValue.Equals("ALL"))
                {
                    ComponentName = ddlCompName.SelectedValue;
                }

                _LaserCode = TextLaserCode.Text;

                if (!ddlStatus.SelectedValue.Equals("ALL"))
                {
                    _Status = ddlStatus.SelectedValue;
                }

                // Model, version, laser code and part name are read from each control's Text;
                // status uses the value worked out above.
                result = CompBasisBLL.QueryCompList((ddlModelNo.Text == "ALL" ? "" : ddlModelNo.Text), (ddlModelVer.Text == "ALL" ? "" : ddlModelVer.Text),
                    (TextLaserCode.Text == "*" ? "" : TextLaserCode.Text), (ddlCompName.Text == "ALL" ? "" : ddlCompName.Text), _Status.Trim(), "");

                // The Checked column is added only when there are rows, so an empty result has no
                // such column.
                if (result.Rows.Count > 0)
                {                    
                    DataColumn chk = new DataColumn("Checked");//在内存里创建列
                    result.Columns.Add(chk); //将新创建的列加载一张表上
                    result.Rows[0]["Checked"] = true; //为了实现默认选中第一行，让第一行设置为选中状态                    
                }               
            }
            catch (Exception e)
            {
                WriteClientMessage(this.Page, MessageType.Warning, e.ToString());
            }
            return result;
        }

        #region events

        /// <summary>
        /// true routes the load through QueryResult so the search fields apply, and the result
        /// replaces the session copy that sorting reads.
        /// </summary>
        protected void btnQuery_Click(object sender, ImageClickEventArgs e)
        {
            BindGvData(true);
        }

       
        /// <summary>
        /// Maps each checked row's index on the current grid page to its hidden system number. The
        /// indexes are page-relative and stay valid only until the grid is rebound. An empty grid
        /// or a page with no checks gives an empty dictionary.
        /// </summary>
        private Dictionary<int, string> GetCheckedDic()
        {
            Dictionary<int, string> chkList = new Dictionary<int, string>();
            for (int i = 0; i < this.gvCompsList.Rows.Count; i++)
            {
                CheckBox chk = this.gvCompsList.Rows[i].FindControl("ckSelect") as CheckBox;
                HiddenField chkHidden = this.gvCompsList.Rows[i].FindControl("hfckSelect") as HiddenField;
                if (chk.Checked)
                {
                    if (!chkList.ContainsKey(i))
                    {
                        chkList.Add(i, chkHidden.Value);
                    }
                }
            }
            return chkList;
        }

        /// <summary>
        /// Runs the same scan as GetCheckedDic but keeps only the system numbers, in row order.
        /// </summary>
        private List<string> GetCheckedList()
        {
            List<string> chkList = new List<string>();
            for (int i = 0; i < this.gvCompsList.Rows.Count; i++)
            {
                CheckBox chk = this.gvCompsList.Rows[i].FindControl("ckSelect") as CheckBox;
                HiddenField chkHidden = this.gvCompsList.Rows[i].FindControl("hfckSelect") as HiddenField;
                if (chk.Checked)
                    chkList.Add(chkHidden.Value);
            }
            return chkList;
        }

        /// <summary>
        /// Copies the header's select-all check box state to the check box of every data row on the
        /// current page.
        /// </summary>
        protected void chkAll_CheckedChanged(object sender, EventArgs e)
        {
            for (int i = 0; i < this.gvCompsList.Rows.Count; i++)
            {
                ((CheckBox)this.gvCompsList.Rows[i].FindControl("ckSelect")).Checked = ((CheckBox)this.gvCompsList.HeaderRow.FindControl("ckAllCheck")).Checked;
            }
        }

        /// <summary>
        /// Sets every row's check box on the current page to CheckFlag; the handlers shown always
        /// pass false to clear the selection.
        /// </summary>
        public void ControlAllCheckStatus(bool CheckFlag)
        {
            for (int i = 0; i < this.gvCompsList.Rows.Count; i++)
            {
                ((CheckBox)this.gvCompsList.Rows[i].FindControl("ckSelect")).Checked = CheckFlag;
            }
        }
        #endregion

        #region others
        protected void gvData_Sorting(object sender, GridViewSortEventArgs e)
        {
            string _sortExpression = e.SortExpression.ToString();
            string _sortDirection = "ASC";

            //第一次點選排序
            if (_sortExpression == this.gvCompsList.Attributes["SortExpression"])
            {
                // Clicking the column that is already sorted flips its direction, and any other
                // column starts at ASC. For example, clicking column X twice gives "X ASC" and
                // then "X DESC".
                _sortDirection = this.gvCompsList.Attributes["SortDirection"].ToString() == _sortDirection ? "DESC" : "ASC";
            }

            //紀錄排序欄位與排序方式
            this.gvCompsList.Attributes["SortExpression"] = _sortExpression;
            this.gvCompsList.Attributes["SortDirection"] = _sortDirection;

            //排序處理
            if (!string.IsNullOrEmpty(_sortExpression) && !string.IsNullOrEmpty(_sortDirection))
            {
                // The string takes the form "column direction", for example "ModifyDate DESC".
                rowFilter = string.Format("{0} {1}", _sortExpression, _sortDirection);
            }
            
            // The table stored by the last BindGvData is re-sorted rather than queried again, so
            // sorting keeps whatever filter produced it.
            DataTable source = (DataTable)Session["CompInfoList"];

            //從下一頁開始要重新利用rowFilter(之前所設的rowFilter會消失)
            //需要重新設定rowFilter OR 重新抓取Table(因為原本抓的值會消失)
            DataTable _dtSortResult = QueryLikeCondition(source.Copy(), rowFilter, ucPaging.PageIndex, ucPaging.PageSize, ref TotalRecordCount);
            // A null result resets the pager to page 0 with no records and no pages, and the grid
            // keeps the rows it already had.
            if (_dtSortResult == null)
            {
                this.ucPaging.BindUI(this.gvCompsList.ID, source, 0, 0, 0);
            }
            else
            {
                // Pages are counted by ceiling division. For example, 45 records at 20 per page
                // give 45 / 20 = 2 with a remainder of 5, so 3 pages.
                TotalPageCount = (TotalRecordCount % ucPaging.PageSize == 0) ? (TotalRecordCount / ucPaging.PageSize) : (TotalRecordCount / ucPaging.PageSize) + 1;

                this.ucPaging.BindUI(this.gvCompsList.ID, source, ucPaging.PageIndex, this.TotalRecordCount, this.TotalPageCount);

                this.gvCompsList.DataSource = _dtSortResult;
                this.gvCompsList.DataBind();
            }
        }

        /// <summary>
        /// Only the paging user control, recognized by the type name ASP.NET generates for its
        /// .ascx, triggers a rebind here.
        /// </summary>
        protected void UpdatePanel1_AJAXRefresh(object sender, EventArgs e)
        {
            WebControl ctrl = null;
            SelteRia.UserControl.GridPagingControl _Paging = null;
            //頁面更動
            if (sender.GetType().ToString() == "ASP.usercontrol_gridpagingcontrol_ascx")
            {
                _Paging = (SelteRia.UserControl.GridPagingControl)sender;
                onDataTableMovePaged();
            }
            else
            {
                ctrl = (WebControl)sender;
            }
        }

        /// <summary>
        /// Rebinds with the search of the query fields; any exception is swallowed, so a failed
        /// page move leaves the grid as it was.
        /// </summary>
        private void onDataTableMovePaged()
        {
            try
            {
                //確保搜尋條件維持
                BindGvData(true);
            }
            catch (Exception ex)
            {

            }
        }

        /// <summary>
        /// Data rows get a yellow hover highlight; the earlier color is kept in the page-global
        /// script variable aa and restored on mouseout. Header, footer and pager rows are left
        /// unchanged.
        /// </summary>
        protected void gvData_RowCreated(object sender, GridViewRowEventArgs e)
        {
            try
            {
                DataControlRowType rowType = e.Row.RowType;
                if (rowType != DataControlRowType.DataRow)
                {
                    return;
                }
                else
                {
                    e.Row.Attributes.Add("onmouseover", "aa=this.style.backgroundColor;this.style.backgroundColor='#FFFF00';");
                    e.Row.Attributes.Add("onmouseout", "this.style.backgroundColor=aa;");
                }
            }
            catch (Exception ex)
            {

            }
        }

        /// <summary>
        /// Double-clicking a data row opens the same edit dialog as the toolbar, using the system
        /// number held in the CommandArgument of the row's btnModify button.
        /// </summary>
        protected void gvData_RowDataBound(object sender, GridViewRowEventArgs e)
        {
            if (e.Row.RowType == DataControlRowType.DataRow)
            {
                string comp_SysNo = ((Button)e.Row.FindControl("btnModify")).CommandArgument;
                string _Script = "window.showModalDialog('AddCavSubComp.aspx?SysNo=" + comp_SysNo + "'" + ",window,'dialogTop=100px;dialogLeft=300px;dialogWidth=800px;dialogHeight=600px;');";
                e.Row.Attributes.Add("ondblclick", "javascript:" + _Script);
            }
            else if (e.Row.RowType == DataControlRowType.Footer)
            {
            }
        }

        //若是從其他地方轉過來不可使用query方式來綁定(會所有的都顯示在同一頁數)
        private void BindGvData(bool sIsQuery)
        {
            // true loads through QueryResult with the search fields, and false loads every record.
            // Either way the result replaces Session["CompInfoList"], which gvData_Sorting reads
            // later.
            IsQuery = sIsQuery;
            DataTable result = new DataTable();
            if (IsQuery)
            {
                result = this.QueryResult();
                Session["CompInfoList"] = result;//保留原始的來源
               
            }
            else
            {
                result = CompBasisBLL.QueryAllCompInfo();
                Session["CompInfoList"] = result;
            }
            // A sort chosen earlier through gvData_Sorting is reused, so rebinding after a query,
            // delete or page move keeps that order. With no sort chosen, the newest ModifyDate
            // comes first.
            string _sortExpression = gvCompsList.Attributes["SortExpression"];
            string _sortDirection = gvCompsList.Attributes["SortDirection"];

            //排序處理
            if (!string.IsNullOrEmpty(_sortExpression) && !string.IsNullOrEmpty(_sortDirection))
            {
                rowFilter = string.Format("{0} {1}", _sortExpression, _sortDirection);
            }
            else
            {
                rowFilter = string.Format("{0} {1}", "ModifyDate", "DESC");
            }
            DataTable source = (DataTable)Session["CompInfoList"];

            //從下一頁開始要重新利用rowFilter(之前所設的rowFilter會消失)
            //需要重新設定rowFilter OR 重新抓取Table(因為原本抓的值會消失)
            DataTable _dtSortResult = QueryLikeCondition(source.Copy(), rowFilter, ucPaging.PageIndex, ucPaging.PageSize, ref TotalRecordCount);
            if (_dtSortResult == null)
            {
                this.ucPaging.BindUI(this.gvCompsList.ID, result, 0, 0, 0);
            }
            else
            {
                // The same ceiling division as in gvData_Sorting; for example, 40 records at 20
                // per page give exactly 2 pages.
                TotalPageCount = (TotalRecordCount % ucPaging.PageSize == 0) ? (TotalRecordCount / ucPaging.PageSize) : (TotalRecordCount / ucPaging.PageSize) + 1;

                this.ucPaging.BindUI(this.gvCompsList.ID, result, ucPaging.PageIndex, this.TotalRecordCount, this.TotalPageCount);

                this.gvCompsList.DataSource = _dtSortResult;
                this.gvCompsList.DataBind();
            }
        }

        #endregion

        #region other functions

        //綁定類型
        protected void MoldTypeDDL_TextChanged(object sender, EventArgs e)
        {
           
        }

        //綁定零件名稱列表
        private void BindCompNameList()
        {
            // The list is rebuilt from appSettings: CompNumber gives the count n, and keys
            // Comp_Key1 to Comp_Keyn give the names, inserted after ALL in order. For example,
            // CompNumber "3" puts the values of Comp_Key1, Comp_Key2 and Comp_Key3 at positions 1
            // to 3.
            ddlCompName.Items.Clear();
            ddlCompName.Items.Insert(0, new ListItem("ALL", "ALL"));
            
            // An empty CompNumber leaves only ALL. A missing CompNumber or Comp_Key entry makes
            // ToString throw on null.
            if (System.Configuration.ConfigurationManager.AppSettings["CompNumber"].ToString().Length > 0)
            {
                int i = Convert.ToInt16(System.Configuration.ConfigurationManager.AppSettings["CompNumber"].ToString());
                

                for (int j = 1; j <= i; j++)
                {
                    string _item = "Comp_Key" + j.ToString();
                    _item = System.Configuration.ConfigurationManager.AppSettings[_item].ToString();
                    ddlCompName.Items.Insert(j, new ListItem(_item, _item));
                }
            }
        }

        //綁定產品型號
        private void BindProduct()
        {
            // Model numbers serve as both text and value. ALL is inserted after DataBind so that
            // binding does not clear it.
            System.Data.DataTable _Result = BasicBLL.QueryProduct();
            ddlModelNo.Items.Clear();
            ddlModelNo.DataSource = _Result;
            ddlModelNo.DataTextField = "MODELNO";
            ddlModelNo.DataValueField = "MODELNO";
            ddlModelNo.DataBind();
            ddlModelNo.Items.Insert(0, new ListItem("ALL", "ALL"));            

            //讓 “全部” 不綁定模號版本
            if (ddlModelNo.SelectedValue == "ALL")
            {
                // Right after binding nothing else is selected, so the first item ALL is the
                // selected value and the version list is reduced to ALL alone.
                ddlModelVer.Items.Clear();
                ddlModelVer.Items.Add(new ListItem("ALL", "ALL"));
                ddlModelVer.SelectedIndex = 0;
            }
        }

        //取得零件狀態名稱
        public string getCompStatus(string iStatusCode)
        {
            // Looks up the trimmed code in StatusTable, which GetStatusDic fills; blank codes and
            // unknown codes both give an empty string.
            string strCompStatus="";
            if (iStatusCode.Trim().Length < 1)
            {
                return "";
            }
            else
            {
                Dictionary<string, string> statusDic = StatusTable;
                if (statusDic.Count > 0)
                {
                    if (statusDic.ContainsKey(iStatusCode.Trim()))
                    {
                        strCompStatus = statusDic[iStatusCode.Trim()];
                    }
                    
                }               
                return strCompStatus;
            }
        }

        //零件狀態
        public void GetStatusDic(DataTable table)
        {
            // Pairs each row's CODE with its CODENAME by walking the CODENAME sequence and the row
            // index i in step, so both values come from the same row. When a code appears twice,
            // the first row's name is kept.
            Dictionary<string, string> statusDic = new Dictionary<string, string>();

            //Select==>得到CODENAME欄位
            //此行等同于 SELECT CODENAME FROM table
            var linqStatusTable = table.AsEnumerable().Select(row => row.Field<string>("CODENAME"));

            //存取dictionary
            int i = 0;
            foreach (var codeName in linqStatusTable)
            {
                string code = table.Rows[i]["CODE"].ToString().Trim();
                if (!statusDic.ContainsKey(code))
                {
                    statusDic.Add(code, codeName);
                }
                i++;
            }
            // The new dictionary replaces the static StatusTable as a whole, and that field is
            // shared by every instance of this page in the application.
            StatusTable = statusDic;
        }

        private void BindCompStatus()
        {
            // The same table feeds StatusTable and the status drop-down, which shows CODENAME and
            // passes CODE on to QueryResult as its value.
            DataTable _DT = CompBasisBLL.BindCompStatus();
            GetStatusDic(_DT);
            ddlStatus.Items.Clear();
            ddlStatus.DataSource = _DT;
            ddlStatus.DataTextField = "CODENAME";
            ddlStatus.DataValueField = "CODE";
            ddlStatus.DataBind();
            ddlStatus.Items.Insert(0, new ListItem("ALL", "ALL"));

        }
        #endregion

        /// <summary>
        /// Rebuilds the version list for the chosen model, with its versions first and ALL appended
        /// last. Choosing ALL resets the list to ALL alone, a model with no versions leaves the
        /// list empty, and an empty selection returns with the list cleared.
        /// </summary>
        protected void ddlModelNo_SelectedIndexChanged(object sender, EventArgs e)
        {
            ddlModelVer.Items.Clear();
            if (ddlModelNo.SelectedValue == "")
                return;

            System.Data.DataTable _Result = BasicBLL.QueryMoldByProduct(ddlModelNo.SelectedValue);
            if (_Result != null && _Result.Rows.Count > 0)
            {
                ddlModelVer.Items.Clear();
                ddlModelVer.DataSource = _Result;
                ddlModelVer.DataTextField = "MOLDVER";
                ddlModelVer.DataValueField = "MOLDVER";
                ddlModelVer.DataBind();

                ddlModelVer.Items.Add(new ListItem("ALL", "ALL"));
            }

            //讓 “全部” 不綁定模號版本
            if (ddlModelNo.SelectedValue == "ALL")
            {
                ddlModelVer.Items.Clear();
                ddlModelVer.Items.Add(new ListItem("ALL", "ALL"));
                ddlModelVer.SelectedIndex = 0;
            }
        }
        protected void ddlModelVer_SelectedIndexChanged(object sender, EventArgs e)
        {
            
        }

    }
}
