using System;
using System.Collections.Generic;
using System.Linq;
using System.Web;
using System.Web.UI;
using System.Web.UI.WebControls;
using System.Web.UI.HtmlControls;
using Systex.Common;
using System.Data;
using System.Configuration;
using Pat.MMSBLL;

namespace MMS
{
    /// <summary>
    /// Lists mould spare parts with filters and retires the checked ones, refusing any part whose
    /// status code is 2.
    /// </summary>
    public class ScrapMoldInfoList : Pat.MMSBLL.PageBase
    {
        protected HtmlHead Head1;
        protected HtmlForm form1;
        protected AjaxControlToolkit.ToolkitScriptManager toolkitScriptManager1;
        protected Label Label4;
        protected DropDownList ddlModelNo;
        protected Label Label3;
        protected DropDownList ddlModelVer;
        protected Label Label1;
        protected TextBox TextLaserCode;
        protected Label lblMaintainUser;
        protected DropDownList ddlCompName;
        protected Label Label2;
        protected DropDownList ddlStatus;
        protected ImageButton btnQuery;
        protected UpdatePanel UpdatePanel2;
        protected SelteRia.UserControl.MasterFunctionControlBarMMS MasterFunctionControlBarMMS;
        protected Panel pnlGVDate;
        protected GridView gvDisCompsList;
        protected SelteRia.UserControl.GridPagingControl ucPaging;
        protected HiddenField hf;

        /// <summary>
        /// Static, so one instance is shared by every user and request of the application;
        /// GetStatusDic clears and refills it on each first page load.
        /// </summary>
        public static Dictionary<string, string> StatusTable = new Dictionary<string, string>();      //狀態

        protected void Page_Load(object sender, EventArgs e)
        {
            // Setup runs only on the first load; the dropdowns and grid keep their state across
            // postbacks through view state.
            if (!IsPostBack)
            {
                Response.Expires =-1;
                InitControl();
                BindProduct();//机种号
                BindCompNameList();
                BindCompStatus();//状态
                // The first view passes false, which lists all parts through QueryAllCompInfo and
                // ignores the filters.
                BindGvData(false);
            }
        }

        private void InitControl()
        {
            this.MasterFunctionControlBarMMS.ReturnButton.ToolTip = "撤销";
            MasterFunctionControlBarMMS.FunctionTitleText = "模具零配件失效清单";
            this.MasterFunctionControlBarMMS.DisableButton.Visible = true;
            this.MasterFunctionControlBarMMS.EnableButton.Visible = true;
            this.MasterFunctionControlBarMMS.ExcelButton.Visible = true;
            this.MasterFunctionControlBarMMS.ReturnButton.Visible = true;
        }

        /// <summary>
        /// Handlers are attached before base.OnInit so they are in place when postback events are
        /// raised later in the page cycle.
        /// </summary>
        protected override void OnInit(EventArgs e)
        {
            this.MasterFunctionControlBarMMS.DisableButton.Click += new ImageClickEventHandler(DisableButton_Click);
            this.MasterFunctionControlBarMMS.ExcelButton.Click += new ImageClickEventHandler(ExcelButton_Click);
            this.MasterFunctionControlBarMMS.EnableButton.Click += new ImageClickEventHandler(EnableButton_Click);
            this.MasterFunctionControlBarMMS.ReturnButton.Click += new ImageClickEventHandler(ReturnButton_Click);
            base.OnInit(e);
        }

        protected void btnQuery_Click(object sender, ImageClickEventArgs e)
        {
            BindGvData(true);
        }
        public void ControlAllCheckStatus(bool CheckFlag)
        {
            for (int i = 0; i < this.gvDisCompsList.Rows.Count; i++)
            {
                CheckBox cBox = (CheckBox)this.gvDisCompsList.Rows[i].FindControl("ckSelect");
                cBox.Checked = CheckFlag;
            }
        }
        /// <summary>
        /// Retires each checked part by its code. A part with status 2 is skipped and an alert is
        /// shown; any other status is sent to DeleteCompData.
        /// </summary>
        public void DisableButton_Click(object sender, EventArgs e)
        {
            Dictionary<int, string> checkedDic = GetCheckedDic();
            if (checkedDic.Count > 0)
            {
                
                foreach (KeyValuePair<int, string> item in checkedDic)
                {
                    string sCompCode = item.Value;//获取模具编码
                    // Rows are looked up by the index GetCheckedDic stored, so this relies on the
                    // grid keeping the same rows during the loop.
                    Label Status = this.gvDisCompsList.Rows[item.Key].FindControl("lblStatusCode") as Label;//模具信息管理状态
                    string sStatus = Status.Text;
                    // Rows with an empty status code are skipped without retiring them or showing
                    // any message.
                    if (sStatus.Length > 0)
                    {
                        // Convert.ToInt16 throws on text that is not a number or is outside the
                        // Int16 range.
                        int iStatus = Convert.ToInt16(sStatus);
                        Boolean flag = false;
                        if (iStatus == 2)
                        {
                           
                            flag = true;
                        }
                        else
                        {

                            if (CompBasisBLL.DeleteCompData(sCompCode, GetLoginUser()))//SCRAP
                            {
                                // The grid is rebound after each successful delete, which replaces
                                // the grid rows while later entries of checkedDic are still being
                                // handled.
                                BindGvData(false);
                            }
                        }
                        if (flag)
                        {
                            WriteClientMessage(this.Page, Systex.Common.Common.MessageType.Alert, "零配件状态使用中则不可失效！！");
                            // Clearing every checkbox after the alert also drops the selection of
                            // rows that were not yet handled.
                            ControlAllCheckStatus(false);
                        }
                    }
                }
            }

        }

        public void ExcelButton_Click(object sender, EventArgs e)
        {
        }
        public void EnableButton_Click(object sender, EventArgs e)
        {
        }
        public void ReturnButton_Click(object sender, EventArgs e)
        {
        }
        protected void Button1_Click(object sender, EventArgs e)
        {
        }

        protected void Button2_Click(object sender, EventArgs e)
        {
        }

        /// <summary>
        /// Maps each checked grid row index to the part code held in its hfckSelect hidden field;
        /// an empty grid gives an empty dictionary.
        /// </summary>
        private Dictionary<int, string> GetCheckedDic()
        {
            Dictionary<int, string> dic = new Dictionary<int, string>();
            for (int i = 0; i < this.gvDisCompsList.Rows.Count; i++)
            {
                CheckBox cBox = this.gvDisCompsList.Rows[i].FindControl("ckSelect") as CheckBox;
                HiddenField hfck = this.gvDisCompsList.Rows[i].FindControl("hfckSelect") as HiddenField;
                if (cBox.Checked)
                {
                    if (!dic.ContainsKey(i))
                    {
                        dic.Add(i, hfck.Value);
                    }
                }
            }
            return dic;
        }

        private List<string> GetCheckedList()
        {
            List<string> li = new List<string>();
            for (int i = 0; i < this.gvDisCompsList.Rows.Count; i++)
            {
                CheckBox cBox = this.gvDisCompsList.Rows[i].FindControl("ckSelect") as CheckBox;
                HiddenField hfck = this.gvDisCompsList.Rows[i].FindControl("hfckSelect") as HiddenField;
                if (cBox.Checked) li.Add(hfck.Value);
            }
            return li;
        }
        protected void gvData_RowDataBound(object sender, GridViewRowEventArgs e)
        {
        }

        protected void gvData_Sorting(object sender, GridViewSortEventArgs e)
        {
        }

        protected void gvData_RowCreated(object sender, GridViewRowEventArgs e)
        {
        }

        protected void UpdatePanel1_AJAXRefresh(object sender, EventArgs e)
        {
            WebControl btnSender = null;
            SelteRia.UserControl.GridPagingControl pagingControl = null;

            // The paging control is recognised by its generated ASP type name, so renaming or
            // moving that .ascx breaks this test and paging stops rebinding.
            if (sender.GetType().ToString() == "ASP.usercontrol_gridpagingcontrol_ascx")
            {
                pagingControl = (SelteRia.UserControl.GridPagingControl)sender;
                onDataTableMovePaged();
            }
            else
                btnSender = (WebControl)sender;
        }

        /// <summary>
        /// Any error while rebinding on a page change is swallowed, so the grid just keeps its old
        /// contents.
        /// </summary>
        private void onDataTableMovePaged()
        {
            try
            {
                BindGvData(true);
            }
            catch (Exception)
            {
            }
        }

        protected void chkAll_CheckedChanged(object sender, EventArgs e)
        {
            for (int i = 0; i < this.gvDisCompsList.Rows.Count; i++)
            {
                CheckBox cBox = (CheckBox)this.gvDisCompsList.Rows[i].FindControl("ckSelect");
                cBox.Checked = ((CheckBox)(this.gvDisCompsList.HeaderRow).FindControl("ckAllCheck")).Checked;
            }
        }

        /// <summary>
        /// The version list is cleared first so a product with no moulds leaves it empty, not
        /// showing the previous product's versions.
        /// </summary>
        protected void ddlModelNo_SelectedIndexChanged(object sender, EventArgs e)
        {
            this.ddlModelVer.Items.Clear();
            if (this.ddlModelNo.SelectedValue == "")
                return;
            DataTable dt = BasicBLL.QueryMoldByProduct(this.ddlModelNo.SelectedValue);
            if (dt != null && dt.Rows.Count > 0)
            {
                this.ddlModelVer.Items.Clear();
                this.ddlModelVer.DataSource = dt;
                this.ddlModelVer.DataTextField = "MOLDVER";
                this.ddlModelVer.DataValueField = "MOLDVER";
                this.ddlModelVer.DataBind();
                // "ALL" is added at the end, so after binding the first real version, not ALL, is
                // selected by default.
                this.ddlModelVer.Items.Add(new ListItem("ALL", "ALL"));

            }

            // Choosing ALL products limits the version list to the single ALL entry.
            if (ddlModelNo.SelectedValue == "ALL")
            {
                this.ddlModelVer.Items.Clear();
                this.ddlModelVer.Items.Add(new ListItem("ALL", "ALL"));
                this.ddlModelVer.SelectedIndex = 0;
            }
        }
        protected void ddlModelVer_SelectedIndexChanged(object sender, EventArgs e)
        {
        }


        /// <summary>
        /// Reads the filter controls and runs the part query; the value "ALL" means no filter and
        /// becomes an empty string.
        /// </summary>
        public DataTable QueryResult()
        {
            DataTable dt = new DataTable();
            try
            {
                string modelNO = "", modelVer = "", laserCode = "", compname = "", status = "";
                if (ddlModelNo.SelectedValue.Equals("ALL"))
                {
                    modelNO = "";
                }
                else
                {
                    modelNO = ddlModelNo.SelectedValue;
                }
                if (ddlModelVer.SelectedValue.Equals("ALL"))
                {
                    modelVer = "";
                }
                else
                {
                    modelVer = ddlModelVer.SelectedValue;
                }
                if (ddlCompName.SelectedValue.Equals("ALL"))
                {
                    compname = "";
                }
                else
                {
                    compname = this.ddlCompName.SelectedValue;
                }
                laserCode = this.TextLaserCode.Text;
                if (this.ddlStatus.SelectedValue.Equals("ALL"))
                {
                    status = "";
                }
                else
                {
                    status = this.ddlStatus.SelectedValue;
                }
                // The product, version and part name filters are passed from the controls' Text
                // here; only status comes from the variables set above. A laser code of exactly
                // "*" also means no filter.
                dt = CompBasisBLL.QueryCompList(ddlModelNo.Text == "ALL" ? "" : ddlModelNo.Text, ddlModelVer.Text == "ALL" ? "" : ddlModelVer.Text, TextLaserCode.Text=="*"?"":TextLaserCode.Text, ddlCompName.Text == "ALL" ? "" : ddlCompName.Text, status.Trim(), "");
                if (dt.Rows.Count > 0)
                {
                    // Adds a Checked column and marks only the first row true; the other rows are
                    // left null.
                    DataColumn dtCol = new DataColumn("Checked");
                    dt.Columns.Add(dtCol);
                    dt.Rows[0]["Checked"] = true;
                }
            }
            catch (Exception exc)
            {
                WriteClientMessage(this.Page, Systex.Common.Common.MessageType.Error, exc.ToString());
            }
            return dt;
        }

        /// <summary>
        /// true runs the filtered query, false lists all parts; either result is kept in
        /// Session["CompInfoList"] and then paged from there.
        /// </summary>
        private void BindGvData(Boolean sIsQuery)
        {
            IsQuery = sIsQuery;
            DataTable dt = new DataTable();
            if (IsQuery)
            {
                dt = QueryResult();
                Session["CompInfoList"] = dt;
            }
            else
            {
                dt = CompBasisBLL.QueryAllCompInfo();
                Session["CompInfoList"] = dt;
            }

            //排序
            string sortExpression = this.gvDisCompsList.Attributes["SortExpression"];
            string sortDirection = this.gvDisCompsList.Attributes["SortDirection"];

            // With no sort set on the grid the rows are ordered by ModifyDate, newest first.
            if (!String.IsNullOrEmpty(sortExpression) && !String.IsNullOrEmpty(sortDirection))
            {
                this.rowFilter = String.Format("{0} {1}", sortExpression, sortDirection);
            }
            else
            {
                this.rowFilter = String.Format("{0} {1}", "ModifyDate", "DESC");
            }

            DataTable tbSource = (DataTable)Session["CompInfoList"];
            // A copy of the session table is paged, so the cached table stays as it is.
            DataTable dtPage = this.QueryLikeCondition(tbSource.Copy(), this.rowFilter, this.ucPaging.PageIndex, this.ucPaging.PageSize, ref this.TotalRecordCount);

            if (dtPage == null)
            {
                ucPaging.BindUI(gvDisCompsList.ID, dt, 0, 0, 0);
            }
            else
            {
                // Ceiling division: 45 records at 20 per page give 45 % 20 = 5, so 45 / 20 + 1 = 3
                // pages. A page size of 0 would divide by zero.
                this.TotalPageCount = this.TotalRecordCount % this.ucPaging.PageSize == 0 ? this.TotalRecordCount / this.ucPaging.PageSize : this.TotalRecordCount / this.ucPaging.PageSize + 1;

                ucPaging.BindUI(gvDisCompsList.ID, dt, ucPaging.PageIndex, TotalRecordCount, TotalPageCount);
                gvDisCompsList.DataSource = dtPage;
                gvDisCompsList.DataBind();
            }
        }



        /// <summary>
        /// 通过模具状态代码查找状态名
        /// </summary>
        /// <param name="iStatusCode">状态代码</param>
        /// <returns>模具状态</returns>
        public string getCompStatus(string iStatusCode)
        {
            string rStatus = "";
            if (iStatusCode.Trim().Length < 1)
            {
                return "";
            }
            Dictionary<string, string> statusDic = StatusTable;
            if (statusDic.Count > 0)
            {
                if (statusDic.ContainsKey(iStatusCode.Trim()))
                {
                    rStatus = statusDic[iStatusCode.Trim()];
                }
            }
            return rStatus;
        }

        /// <summary>
        /// 获取所有的状态信息
        /// </summary>
        /// <param name="table">字典列表</param>
        public void GetStatusDic(DataTable table)
        {
            // Keys are the trimmed CODE column values, which the status dropdown uses as its value.
            Dictionary<string, string> statusDic = new Dictionary<string, string>();
            var statusNames = from row in table.AsEnumerable() select row.Field<string>("CODENAME");
            int i = 0;
            foreach (string sStatusName in statusNames)
            {
                string code = table.Rows[i]["CODE"].ToString().Trim();
                if (!statusDic.ContainsKey(code))
                {
                    statusDic.Add(code, sStatusName);
                }
                i++;
            }
            StatusTable = statusDic;
        }

       
        private void BindCompStatus()
        {
            DataTable dt = CompBasisBLL.BindCompStatus();
            GetStatusDic(dt);
            this.ddlStatus.Items.Clear();
            this.ddlStatus.DataSource = dt;
            this.ddlStatus.DataTextField = "CODENAME";
            this.ddlStatus.DataValueField = "CODE";
            this.ddlStatus.DataBind();
            // ALL is inserted after DataBind, so it stays first and is selected by default.
            this.ddlStatus.Items.Insert(0, new ListItem("ALL", "ALL"));
        }

        private void BindCompNameList()
        {
            this.ddlCompName.Items.Clear();
            this.ddlCompName.Items.Insert(0, new ListItem("ALL", "ALL"));
            // Reads AppSettings CompNumber and then keys Comp_Key1 to Comp_KeyN; a missing key
            // throws on ToString, and a non-numeric count throws in Convert.ToInt16.
            if (ConfigurationManager.AppSettings["CompNumber"].ToString().Length > 0)
            {
                int CompNumber = Convert.ToInt16(ConfigurationManager.AppSettings["CompNumber"].ToString());
                for (int i = 1; i <= CompNumber; i++)
                {
                    string sCompName = "Comp_Key" + i.ToString();
                    sCompName = ConfigurationManager.AppSettings[sCompName].ToString();
                    this.ddlCompName.Items.Insert(i, new ListItem(sCompName, sCompName));
                }
            }
        }

        private void BindProduct()
        {
            DataTable dt = BasicBLL.QueryProduct();
            this.ddlModelNo.Items.Clear();
            this.ddlModelNo.DataSource = dt;
            this.ddlModelNo.DataTextField = "MODELNO";
            this.ddlModelNo.DataValueField = "MODELNO";
            this.ddlModelNo.DataBind();
            this.ddlModelNo.Items.Insert(0, new ListItem("ALL", "ALL"));
            // ALL is the only item selected right after the insert, so this always resets the
            // version list to ALL on load.
            if (ddlModelNo.SelectedValue == "ALL")
            {
                this.ddlModelVer.Items.Clear();
                this.ddlModelVer.Items.Add(new ListItem("ALL", "ALL"));
                this.ddlModelVer.SelectedIndex = 0;
            }
        }
    }
}
