/*
 * Maintains one mold's basic record. A first request without an Mno query value opens an empty Add
 * form, while a request with Mno loads that mold in Edit mode and locks its key fields. Page_Load
 * stores the mode in ViewState and the mold code in a hidden field, and InitControl then sets up
 * the shared toolbar and fills the form and the two component grids; OnInit wires the toolbar's
 * Add, Exit, Save, Return and Edit clicks to this page on every request. Edit re-enables Save and
 * makes the grid rows editable, and Save builds a MoldBasisInfo from the form and then updates or
 * inserts it through MoldBasisBLL. Each grid receives two extra header rows, one of which holds a
 * checkbox and a textbox that btngvData later finds by their fixed IDs, and a static status-name
 * dictionary is shared by all requests and filled lazily.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Web;
using System.Web.UI;
using System.Web.UI.WebControls;
using System.Data;
using Pat.MMSModel;
using Pat.MMSBLL;
using System.Data.SqlClient;
using AjaxControlToolkit;
namespace MMS
{
    public partial class SingleMoldInfo : PageBase
    {
        /// <summary>
        /// Kept in ViewState, so each page keeps its own value across postbacks. It reads as false
        /// until a value is stored. EditButton_Click sets it and
        /// SaveButton_Click reads it to choose between stamping creator and modifier or only
        /// modifier.
        /// </summary>
        Boolean bEdit
        {
            get { return (this.ViewState["bEdit"] != null) && Convert.ToBoolean(ViewState["bEdit"]); }
            set { this.ViewState["bEdit"] = value; }
        }
        /// <summary>
        /// Fixed IDs for the sync checkbox and its textbox in CreateCombiHeaderCell; btngvData
        /// finds those controls again by the same IDs, so both places must stay in step. These
        /// fields are public static and not readonly, so a change made anywhere affects every page.
        /// </summary>
        public static string SetDrawChkName = "Chk_AllMoldDraw";
        public static string GetAllDrawName = "Txt_AllMoldDraw";
        /// <summary>
        /// Reads as "Add" while nothing is stored; Page_Load sets it once on the first request, and
        /// InitControl treats "Add" as new and any other value as edit.
        /// </summary>
        public string Mode        //页面模式,新增或编辑
        {
            get { return (this.ViewState["Mode"] != null) ? Convert.ToString(ViewState["Mode"]) : "Add"; }
            set { this.ViewState["Mode"] = value; }
        }
        /// <summary>
        /// Static, so one code-to-name dictionary serves all requests and users for the life of the
        /// application; getCompStatus fills it only while it is empty, and GetStatusDic replaces it
        /// as a whole.
        /// </summary>
        public static Dictionary<string, string> StatusTable = new Dictionary<string, string>();
        protected void Page_Load(object sender, EventArgs e)
        {
            // Setup runs only on the first request; on postbacks the form and grids keep their
            // restored state and only the event handlers act on them.
            if (!IsPostBack)
            {
                if (Request.QueryString["Mno"] != null)
                {
                    // An Mno value means edit mode: the response is marked as already expired so
                    // the browser refetches it, and the code goes into hfMoldCode, which later
                    // postbacks and SaveButton_Click read.
                    Response.Expires = -1;
                    Mode = "Edit";
                    hfMoldCode.Value = Request.QueryString["Mno"];
                }
                else//新建
                {
                    Mode = "Add";
                }
                InitControl();
            }
        }
        private void InitControl()
        {
            //MasterFunctionControlBarMMS 按钮初始化
            MasterFunctionControlBarMMS.AddButton.Visible = true;
            // Only the buttons named here are touched; the rest keep whatever the toolbar markup
            // gives them.
            MasterFunctionControlBarMMS.ExcelButton.Visible = false;
            MasterFunctionControlBarMMS.SaveButton.Visible = true;
            MasterFunctionControlBarMMS.ReturnButton.Visible = true;
            MasterFunctionControlBarMMS.EditButton.Visible = true;
            MasterFunctionControlBarMMS.ExitButton.Visible = true;
            MasterFunctionControlBarMMS.ReturnButton.ToolTip = "撤销";
            MasterFunctionControlBarMMS.ExitButton.ToolTip = "返回";
            MasterFunctionControlBarMMS.FunctionTitleText = "模具基本资料维护";

            if (Mode == "Add")
            {
                //新建
                MasterFunctionControlBarMMS.FunctionTitleText = "新增模具资料";
                // Selects code "0" in the freshly bound list; that code must be among the CODE
                // values BindMoldStatus loads, because a DropDownList rejects a SelectedValue it
                // does not contain.
                BindMoldStatus(ddlStatus, "0");     //状态清单，新模具为新建
                // Eight blank cavity rows per grid are the starting count; CaveNumber_Textchanged
                // rebuilds the rows when the user enters a cavity number.
                ExpandGridViewData(gvCompList1, false, 8);          //根据用户选择CS数列出对应的模仁CavNumber个数。
                ExpandGridViewData(gvCompList2, false, 8);

                // Must follow the grid binding above, because btngvData walks the bound rows and
                // the extra header rows; passing true opens laser code and status editing.
                btngvData(true);
                // The toolbar's Enable properties are bypassed here, so Enabled and ImageUrl are
                // set directly on the returned buttons.
                MasterFunctionControlBarMMS.AddButton.Enabled = false;
                MasterFunctionControlBarMMS.AddButton.ImageUrl = "../Images/Toolbar-Add_Disable.png";
                MasterFunctionControlBarMMS.EditButton.Enabled = false;
                MasterFunctionControlBarMMS.EditButton.ImageUrl = "../Images/Toolbar-Edit_Disable.png";
            }
            else
            {
                //编辑
                MasterFunctionControlBarMMS.FunctionTitleText = "编辑模具资料";
                // Fills the form and both grids from the stored record before the fields below are
                // locked.
                BindEditInfo(hfMoldCode.Value);

                // Type, model, version, lens number and cavity count stay read-only in edit mode,
                // and Save stays off until Edit is clicked.
                rbMoldType.Enabled = false;
                txtModelNo.Enabled = false;
                txtMoldVer.Enabled = false;
                txtPNum.Enabled = false;
                txtCaveNum.Enabled = false;

                MasterFunctionControlBarMMS.SaveButton.Enabled = false;
                MasterFunctionControlBarMMS.SaveButton.ImageUrl = "../Images/Toolbar-Save_Disable.png";
            }

        }
        protected override void OnInit(EventArgs e)
        {
            // Handlers are attached on every request, before base.OnInit, because event
            // subscriptions belong to the page instance and are not kept between requests; without
            // them the toolbar clicks would post back with nothing to run.
            MasterFunctionControlBarMMS.AddButton.Click += new ImageClickEventHandler(AddButton_Click);
            MasterFunctionControlBarMMS.ExitButton.Click += new ImageClickEventHandler(ExitButton_Click);
            MasterFunctionControlBarMMS.SaveButton.Click += new ImageClickEventHandler(SaveButton_Click);
            MasterFunctionControlBarMMS.ReturnButton.Click += new ImageClickEventHandler(ReturnButton_Click);
            MasterFunctionControlBarMMS.EditButton.Click += new ImageClickEventHandler(EditButton_Click);
            base.OnInit(e);
        }
        protected void rbMoldType_OnSelectedIndexChanged(object sender, EventArgs e)
        {
            // Only the LENS type takes a lens number; other types lock the box and give it the
            // read-only style, and the box keeps any text already typed.
            if (rbMoldType.SelectedValue == "LENS")
            {
                this.txtPNum.Enabled = true;
                this.txtPNum.CssClass = "CSInputControl";
            }
            else
            {
                this.txtPNum.Enabled = false;
                this.txtPNum.CssClass = "CSReadOnlyControl";
            }
        }
        #region IBusinessbar
        /// <summary>
        /// Does nothing on this page; in Add mode InitControl also disables the button.
        /// </summary>
        public void AddButton_Click(object sender, ImageClickEventArgs e)
        {
            return;
        }
        /// <summary>
        /// Builds the record from the form, then updates it when QueryMoldInfo finds an existing
        /// row for it, or adds it otherwise, and tells the user which.
        /// </summary>
        public void SaveButton_Click(object sender, ImageClickEventArgs e)
        {
            MoldBasisInfo oMoldBasisInfo = new MoldBasisInfo();
            // Set only when Page_Load put an Mno in the hidden field; in Add mode Moldcode keeps
            // whatever MoldBasisInfo gives it.
            if (this.hfMoldCode.Value.Length > 0)
            {
                oMoldBasisInfo.Moldcode = hfMoldCode.Value;
            }
            // Trimmed and upper-cased, so " ab12 " is stored and looked up as "AB12".
            oMoldBasisInfo.Modelno = this.txtModelNo.Text.Trim().ToUpper();
            oMoldBasisInfo.Moldver = this.txtMoldVer.Text.Trim().ToUpper();
            oMoldBasisInfo.Moldcategory = rbMoldType.SelectedValue;
            oMoldBasisInfo.Moldcavs = this.txtCaveNum.Text.Trim();
            // An empty lens box leaves Lensnum unset rather than setting an empty string.
            if (this.txtPNum.Text.Trim().Length > 0)
                oMoldBasisInfo.Lensnum = this.txtPNum.Text.Trim();
            oMoldBasisInfo.Opening = this.ddlEnabled.SelectedValue;
            oMoldBasisInfo.Statuscode = this.ddlStatus.SelectedValue;
            // The FactoryType app setting must exist: the indexer returns null for a missing key,
            // and ToString then throws.
            oMoldBasisInfo.Factory = System.Configuration.ConfigurationManager.AppSettings["FactoryType"].ToString();
            oMoldBasisInfo.Comment = this.Txt_Comment.Text;
            // A single DateTime.Now read feeds both Createdate and Modifydate, so a new record
            // gets equal dates; in Add mode Edit is disabled, bEdit is never set, and this branch
            // is the one taken.
            if (!bEdit)
            {
                oMoldBasisInfo.Creator = oMoldBasisInfo.Modifier = this.GetLoginUser();
                oMoldBasisInfo.Createdate = oMoldBasisInfo.Modifydate = System.DateTime.Now;
            }
            else
            {
                oMoldBasisInfo.Modifier = this.GetLoginUser();
                oMoldBasisInfo.Modifydate = System.DateTime.Now;
            }

            /*操作前先要使用模具型号,模仁版本,厂商，检查资料库内是否已存在此资料，如果已存在那就转为自动编辑模式*/
            DataTable dtmoldinfo = MoldBasisBLL.QueryMoldInfo(oMoldBasisInfo);
            // Stays as the failure text when the chosen BLL call returns false.
            string sResult = "保存失败";
            // Any row that QueryMoldInfo finds sends the save to UpdateSingleMoldInfo whatever the
            // page Mode is; only a null or empty result leads to an insert.
            if (dtmoldinfo != null && dtmoldinfo.Rows.Count > 0)
            {
                if (Pat.MMSBLL.MoldBasisBLL.UpdateSingleMoldInfo(oMoldBasisInfo))
                {
                    sResult = "更新成功";

                }
            }
            else if (Pat.MMSBLL.MoldBasisBLL.InsertOneMoldBasis(oMoldBasisInfo, (rbMoldType.SelectedValue == "LENS" && IsNumber(this.txtPNum.Text.Trim())) ? int.Parse(this.txtPNum.Text.Trim()) : 0, this.txtProName.Text.Trim()))
            {
                // Insert path: the lens count passed is the parsed txtPNum only for a LENS mold
                // whose text passes IsNumber, and 0 otherwise; for example, LENS with "4" gives 4
                // and HD with "4" gives 0. txtProName is passed only to the insert call.
                sResult = "新增成功";
            }
            // The result text is shown as a client alert, and the form is left as it is.
            WriteClientMessage(Page, Systex.Common.Common.MessageType.Alert, sResult);
        }
        public void EditButton_Click(object sender, ImageClickEventArgs e)
        {
            // Stored before btngvData runs, so one value drives grid editing now and the
            // modifier-only stamping on the next Save postback.
            bEdit = true;
            btngvData(bEdit);
            MasterFunctionControlBarMMS.SaveButton.Enabled = true;
            MasterFunctionControlBarMMS.SaveButton.ImageUrl = "../Images/Toolbar-Save_Enable.png";
            // Return is switched off while editing; its picture is set directly because
            // ReturnButtonEnable does not change images.
            MasterFunctionControlBarMMS.ReturnButton.Enabled = false;
            MasterFunctionControlBarMMS.ReturnButton.ImageUrl = "../Images/Toolbar-Exit.png";
        }
        /// <summary>
        /// Return and Exit do nothing here beyond the tooltips 撤销 and 返回 that InitControl gives
        /// them.
        /// </summary>
        public void ReturnButton_Click(object sender, ImageClickEventArgs e)
        {
            return;
        }
        public void ExitButton_Click(object sender, ImageClickEventArgs e)
        {
            return;
        }
        #endregion
        #region 查询结果状态码
        /// <summary>
        /// Blank input returns "" at once, and a null input throws on Trim. The shared StatusTable
        /// is loaded from CompBasisBLL.BindCompStatus only while it is empty, so after a non-empty
        /// load new codes are not seen unless GetStatusDic runs again; an empty load is retried on
        /// the next call. Lookup uses the trimmed code, so " 3 " is found as "3", and unknown codes
        /// give "".
        /// </summary>
        public string getCompStatus(string iStatusCode)
        {
            string sCompStatus = "";
            if (iStatusCode.Trim().Length < 1) return "";
            if (StatusTable.Count < 1)
            {
                DataTable dt = CompBasisBLL.BindCompStatus();
                GetStatusDic(dt);
            }
            Dictionary<string, string> statusDic = StatusTable;
            if (statusDic.Count > 0)
            {
                if (statusDic.ContainsKey(iStatusCode.Trim()))
                {
                    sCompStatus = statusDic[iStatusCode.Trim()];
                }
            }
            return sCompStatus;
        }
        /// <summary>
        /// Keys are the trimmed CODE column values; the first name for a code is kept.
        /// </summary>
        public void GetStatusDic(DataTable table)
        {
            Dictionary<string, string> statusDic = new Dictionary<string, string>();
            System.Collections.Generic.IEnumerable<string> statusList =
                from row in table.AsEnumerable()
                select row.Field<string>("CODENAME");
            // k walks table.Rows in step with the query, which yields CODENAME in row order, so
            // each name is paired with its own row's CODE. For example, rows (A, x), (A, y), (B,
            // z) give {A: x, B: z}, and a DBNull CODE becomes the key "".
            int k = 0;
            foreach (string sValue in statusList)
            {
                string code = table.Rows[k]["CODE"].ToString().Trim();
                if (!statusDic.ContainsKey(code))
                {
                    statusDic.Add(code, sValue);
                }
                k += 1;
            }
            // Replaces the static table for every page at once, not just this one.
            StatusTable = statusDic;
        }
        #endregion
        #region 绑定值得方法
        /// <summary>
        /// Reads the mold by its code and fills the form; an empty result leaves the form as it
        /// was.
        /// </summary>
        protected void BindEditInfo(string sMoldCode)
        {
            DataTable dt = MoldBasisBLL.QueryMoldInfoByMoldCode(sMoldCode);
            if (dt.Rows.Count > 0)
            {
                // BindMoldCategory returns 0 and selects LENS for any category other than HD, DW
                // or CA; for those rows the stored category text is copied into the lens box, so
                // category "4" shows LENS with 4.
                if (this.BindMoldCategory(dt.Rows[0]["MoldCategory"].ToString()) == 0)
                {
                    this.txtPNum.Text = dt.Rows[0]["MoldCategory"].ToString();  //模具型态，回朔MOLDCATEGORY栏位到PNum
                }
                this.txtModelNo.Text = dt.Rows[0]["ModelNo"].ToString();
                this.txtMoldVer.Text = dt.Rows[0]["MoldVer"].ToString();
                this.txtProName.Text = dt.Rows[0]["ProductName"].ToString();
                this.txtCaveNum.Text = dt.Rows[0]["MoldCavs"].ToString();
                // Rebinds the status list with the stored code selected; that code must be in the
                // list.
                this.BindMoldStatus(ddlStatus, dt.Rows[0]["StatusCode"].ToString());
                if (dt.Rows[0]["Opening"].ToString().Trim().Length > 0)
                {
                    // Only a non-blank Opening is applied, trimmed and upper-cased, so " y "
                    // selects item Y; the value must exist in ddlEnabled.
                    this.ddlEnabled.SelectedValue = dt.Rows[0]["Opening"].ToString().Trim().ToUpper();  //Opening状态
                }
                this.Txt_Comment.Text = dt.Rows[0]["Comment"].ToString();

                // Must come after the fields above, because QueryResult filters by txtModelNo,
                // txtMoldVer and ddlStatus as they are now; "C" fills the first grid and "F" the
                // second.
                QueryResult(gvCompList1, "模仁", "C");
                QueryResult(gvCompList2, "模仁", "F");

                if (this.txtCaveNum.Text.Length < 1) { return; }
            }
        }
        private void BindMoldStatus(DropDownList ddlName, string sValue)
        {
            // Fetches the status list from MoldBasisBLL on each call; btngvData calls this once
            // per grid row, so n rows mean n fetches.
            DataTable dt = MoldBasisBLL.BindMoldStatus();
            ddlName.Items.Clear();
            ddlName.DataSource = dt;
            ddlName.DataTextField = "CODENAME";
            ddlName.DataValueField = "CODE";
            ddlName.DataBind();
            // Set after DataBind so the items exist; the trimmed value must match a CODE.
            ddlName.SelectedValue = sValue.Trim();
        }
        public int BindMoldCategory(string sMoldCategory)
        {
            // Categories are compared trimmed and upper-cased, so " hd " selects HD and returns 1;
            // DW gives 2 and CA gives 3, and anything else, including blank, selects LENS and
            // returns 0.
            int iType = 0;
            switch (sMoldCategory.ToUpper().Trim())
            {
                case "HD":
                    this.rbMoldType.SelectedValue = sMoldCategory.ToUpper().Trim();
                    iType = 1;
                    break;
                case "DW":
                    this.rbMoldType.SelectedValue = sMoldCategory.ToUpper().Trim();
                    iType = 2;
                    break;
                case "CA":
                    this.rbMoldType.SelectedValue = sMoldCategory.ToUpper().Trim();
                    iType = 3;
                    break;
                default:
                    this.rbMoldType.SelectedValue = "LENS";
                    iType = 0;
                    break;
            }
            return iType;
        }
        public DataTable QueryResult(GridView gvName, string sCompName, string sMoldSide)
        {
            DataTable dt = new DataTable();
            try
            {
                string sStatusValue = "";
                // An "ALL" status, like "ALL" in the model or version box, is passed as ""; the
                // third filter argument is always "".
                if (!this.ddlStatus.SelectedValue.Equals("ALL"))
                {
                    sStatusValue = ddlStatus.SelectedValue;
                }
                dt = CompBasisBLL.QueryCompList((txtModelNo.Text == "ALL") ? "" : txtModelNo.Text
                                            , (txtMoldVer.Text == "ALL") ? "" : txtMoldVer.Text
                                            , "", (sCompName.Trim() == "ALL") ? ""
                                            : sCompName.Trim(), sStatusValue.Trim(), sMoldSide);

                // The grid is bound only when rows come back, so an empty result leaves the grid
                // showing its earlier rows.
                if (dt.Rows.Count > 0)
                {
                    gvName.DataSource = dt;
                    gvName.DataBind();
                }

            }
            catch (Exception ek)
            {
                // Any failure is shown to the user as a critical message holding the full
                // exception text, and dt is still returned, empty if the query itself threw.
                WriteClientMessage(Page, Systex.Common.Common.MessageType.Critical, ek.ToString());
            }
            return dt;
        }
        #endregion
        #region GridView资料合并
        /// <summary>
        /// Merges runs of equal text across one row: the first cell of each run widens and the
        /// later cells are hidden. ColumnSpan 0 means unset, so the first merge makes it 2; for
        /// example, A, A, B, B, B gives cell 0 a span of 2 and cell 2 a span of 3.
        /// </summary>
        public static void GroupRow(GridView GridView1, int rows)
        {
            TableCell contact = GridView1.Rows[rows].Cells[0];
            for (int i = 1; i < GridView1.Rows[rows].Cells.Count; i++)
            {
                TableCell nextContact = GridView1.Rows[rows].Cells[i];
                if (contact.Text == nextContact.Text)
                {
                    nextContact.Visible = false;
                    if (contact.ColumnSpan == 0)
                    {
                        contact.ColumnSpan = 1;
                    }
                    contact.ColumnSpan += 1;
                    contact.VerticalAlign = VerticalAlign.Middle;
                }
                else
                {
                    contact = nextContact;
                }
            }
        }
        /// <summary>
        /// Merges cells sCol through eCol - 1 of one row into cell sCol whatever their text, with
        /// eCol exclusive. For example, sCol 2 and eCol 5 hide cells 3 and 4 and give cell 2 a span
        /// of 3; when eCol - sCol is 1 or less, nothing changes.
        /// </summary>
        public static void GroupRow(GridView GridView1, int rows, int sCol, int eCol)
        {
            TableCell contact = GridView1.Rows[rows].Cells[sCol];
            for (int i = 1; i < eCol - sCol; i++)
            {
                TableCell nextContact = GridView1.Rows[rows].Cells[i + sCol];
                nextContact.Visible = false;
                if (contact.ColumnSpan == 0)
                {
                    contact.ColumnSpan = 1;
                }
                contact.ColumnSpan += 1;
                contact.VerticalAlign = VerticalAlign.Middle;
            }
        }
        /// <summary>
        /// Vertical form of GroupRow: equal text down one column folds into the first cell of each
        /// run through RowSpan. It returns at once when there are no rows or when cols lies past
        /// the first row's last cell.
        /// </summary>
        public static void GroupCol(GridView GridView1, int cols)
        {
            if (GridView1.Rows.Count < 1 || cols > (GridView1.Rows[0].Cells.Count - 1))
            {
                return;
            }
            TableCell contact = GridView1.Rows[0].Cells[cols];
            for (int i = 1; i < GridView1.Rows.Count; i++)
            {
                TableCell nextContact = GridView1.Rows[i].Cells[cols];
                if (contact.Text == nextContact.Text)
                {
                    nextContact.Visible = false;
                    if (contact.RowSpan == 0)
                    {
                        contact.RowSpan = 1;
                    }
                    contact.RowSpan += 1;
                    contact.VerticalAlign = VerticalAlign.Middle;
                }
                else
                {
                    contact = nextContact;
                }
            }
        }
        /// <summary>
        /// Hides rows sRow + 1 through eRow - 1 in one column and extends the cell in row sRow to
        /// cover them, whatever their text; the guard checks cols against the declared Columns
        /// count.
        /// </summary>
        public static void GroupCol(GridView GridView1, int cols, int sRow, int eRow)
        {
            if (GridView1.Rows.Count < 1 || cols > (GridView1.Columns.Count - 1))
            {
                return;
            }
            TableCell contact = GridView1.Rows[sRow].Cells[cols];
            for (int i = 1; i < eRow - sRow; i++)
            {
                TableCell nextContact = GridView1.Rows[sRow + i].Cells[cols];
                nextContact.Visible = false;
                if (contact.RowSpan == 0)
                {
                    contact.RowSpan = 1;
                }
                contact.RowSpan += 1;
                contact.VerticalAlign = VerticalAlign.Middle;
            }
        }
        #endregion
        #region 展开DataGrid绑定值
        /// <summary>
        /// Does nothing when IsQuery is true. Otherwise it rebinds the grid to a fresh table of
        /// sCavNo rows numbered 1 to sCavNo, with blank laser code, drawing version and status, so
        /// earlier rows are dropped; a value of 0 or less binds an empty table.
        /// </summary>
        public void ExpandGridViewData(GridView ShowGv, bool IsQuery, int sCavNo)
        {                 //Cav，行数
            if (IsQuery) { }
            else
            {      //新增?时自动create几行
                DataTable dt = new DataTable();
                DataColumn col1 = dt.Columns.Add("CavNo", System.Type.GetType("System.String"));
                dt.Columns.Add("LaserCode", System.Type.GetType("System.String"));
                dt.Columns.Add("MoldDrawVer", System.Type.GetType("System.String"));
                dt.Columns.Add("StatusCode", System.Type.GetType("System.String"));
                DataRow drow;
                for (int i = 0; i < sCavNo; i++)
                {
                    drow = dt.NewRow();
                    int CavVar = i + 1;
                    drow["CavNo"] = CavVar.ToString();
                    drow["LaserCode"] = "";
                    drow["MoldDrawVer"] = "";
                    drow["StatusCode"] = "";
                    dt.Rows.Add(drow);
                }
                ShowGv.DataSource = dt;
                ShowGv.DataBind();
            }
        }
        #endregion
        #region Method
        #region 加Header title
        /// <summary>
        /// Runs from the header RowCreated handlers and inserts two rows at the top of the grid's
        /// inner table (gv.Controls[0]). Index 0 holds a title spanning four columns (for example,
        /// 固侧 and 模仁 give 固侧模仁), and index 1 holds the drawing-version checkbox and textbox;
        /// btngvData reads index 1, so this order must hold.
        /// </summary>
        public void CreateCombiHeaderCell(GridView gv, string sCompName, string sSideName)
        {
            //建立新的格式显示每个字段
            GridViewRow row = new GridViewRow(0, 0, DataControlRowType.Header, DataControlRowState.Insert);
            //ctrl 加在gridview
            TableCell cell = new TableCell();
            cell.CssClass = "tabHead";
            cell.Text = sSideName.Trim() + sCompName.Trim();
            cell.ColumnSpan = 4;
            row.Cells.Add(cell);         // 加在 header方格里 
            gv.Controls[0].Controls.AddAt(0, row);
            //图面版本填写：标题行新增二行
            GridViewRow drawrow = new GridViewRow(1, 0, DataControlRowType.Header, DataControlRowState.Insert);
            TableCell Drawcell = new TableCell();
            Drawcell.ID = "DrwSettable";
            Drawcell.Text = "图面版本";
            Drawcell.ColumnSpan = 4;
            CheckBox checkbox = new CheckBox();
            checkbox.Text = "同步图面版本";
            TextBox textbox = new TextBox();
            // Both grids use the same shared IDs, which works because each GridView is its own
            // naming container.
            checkbox.ID = SetDrawChkName;
            textbox.ID = GetAllDrawName;
            Drawcell.Controls.Add(checkbox);
            Drawcell.Controls.Add(textbox);
            Drawcell.CssClass = "tabHead";
            drawrow.Cells.Add(Drawcell);         // 加在  header的格里面
            gv.Controls[0].Controls.AddAt(1, drawrow);
        }
        #endregion
        #region 模仁盘资料(弃)以及编辑功能
        /// <summary>
        /// Walks gvCompList1 and gvCompList2 (j from 1 to 2) and sets each row's editing state:
        /// true opens laser code and the status dropdown and hides the status text, and false does
        /// the reverse.
        /// </summary>
        private void btngvData(bool btnenable)
        {
            Boolean btnc = !btnenable;      //判断CheckBox状态开关相反动作
            for (int i = 2, j = 1; j <= i; j++)     //按照绘面种类数目遍历循环
            {
                string sgvname = "gvCompList" + j.ToString();       //排巡页面控制项名称
                GridView gvname = (GridView)this.FindControl(sgvname);
                // Relies on the bound grid's inner table carrying the generated ID ctl00.
                Table tbname = (Table)gvname.FindControl("ctl00");
                if (tbname == null) continue;       //无资料未绑定的grid没有表格
                // Row 1 is the header row added by CreateCombiHeaderCell; the checkbox's Checked
                // value, read by reflection, replaces the starting value of btnc.
                CheckBox chk = (CheckBox)tbname.Rows[1].FindControl(SetDrawChkName);      //取得控制项之值
                Type thisType = chk.GetType();
                System.Reflection.PropertyInfo property = thisType.GetProperty("Checked");
                if (property != null)
                {
                    btnc = (Boolean)(property.GetValue(chk, null));   //抓到页面控制开始启用
                    if (btnc == true)
                    {
                        Control ctrDraw = tbname.Rows[1].FindControl(GetAllDrawName);
                        Type DrawType = ctrDraw.GetType();
                        System.Reflection.PropertyInfo Drawproperty = DrawType.GetProperty("Text");
                        string sAllMoldDraw = "";
                        if (Drawproperty != null)
                        {
                            sAllMoldDraw = Drawproperty.GetValue(ctrDraw, null).ToString();
                        }
                    }
                }
                // For each row, the drawing-version box is open only while the sync box is
                // unchecked, and the row's status dropdown is rebound with the code from
                // lblStatusCode before it is shown or hidden.
                for (int k = gvname.Rows.Count, y = 0; y < k; y++)
                {
                    ((TextBox)gvname.Rows[y].FindControl("txtLaserCode")).Enabled = btnenable;
                    ((TextBox)gvname.Rows[y].FindControl("txtMoldDrawVer")).Enabled = !btnc;
                    string CellStatusCode = ((Label)gvname.Rows[y].FindControl("lblStatusCode")).Text;
                    ((TextBox)gvname.Rows[y].FindControl("txtStatus")).Visible = !btnenable;
                    BindMoldStatus((DropDownList)gvname.Rows[y].FindControl("ddlStatus2"), CellStatusCode);
                    ((DropDownList)gvname.Rows[y].FindControl("ddlStatus2")).Enabled = btnenable;
                    ((DropDownList)gvname.Rows[y].FindControl("ddlStatus2")).Visible = btnenable;
                }
            }
        }
        #endregion
        #endregion
        #region [ Event Handle ]
        protected void gv_DataBound_F(object sender, EventArgs e)
        {
        }
        /// <summary>
        /// Fires for each row as it is created; only the header row triggers the two extra header
        /// rows, titled 固侧模仁 here.
        /// </summary>
        protected void gvData_RowCreated_F(object sender, GridViewRowEventArgs e)//前侧标题
        {
            if (e.Row.RowType == DataControlRowType.Header)
            {
                CreateCombiHeaderCell((GridView)sender, "模仁", "固侧");//create前侧grid标题
            }
        }
        protected void gvData_RowDataBound_F(object sender, GridViewRowEventArgs e)
        {
        }
        protected void gvData_Sorting_F(object sender, GridViewSortEventArgs e) { }

        protected void gv_DataBound_C(object sender, EventArgs e)
        {
        }
        /// <summary>
        /// Same as the F handler, but titled 可侧模仁.
        /// </summary>
        protected void gvData_RowCreated_C(object sender, GridViewRowEventArgs e)//CS 标题
        {
            if (e.Row.RowType == DataControlRowType.Header)
            {
                CreateCombiHeaderCell((GridView)sender, "模仁", "可侧");//create可侧grid标题
            }
        }
        protected void gvData_RowDataBound_C(object sender, GridViewRowEventArgs e)
        {
        }
        protected void gvData_Sorting_C(object sender, GridViewSortEventArgs e) { }

        /// <summary>
        /// Falls back to 8 rows when the text is blank, not a number, too large for int, zero or
        /// negative; "12" gives 12 rows, while "0" or "abc" gives 8.
        /// </summary>
        protected void CaveNumber_Textchanged(object sender, EventArgs e)
        {
            int iCav = 8;
            try
            {
                if (int.Parse(txtCaveNum.Text.Trim()) > 0)
                {
                    iCav = int.Parse(txtCaveNum.Text.Trim());
                }
            }
            catch
            { }
            // Both grids are rebuilt blank, which drops any entered rows, and then opened for
            // editing.
            ExpandGridViewData(gvCompList1, false, iCav);          //根据用户选择CS数列出对应的模仁CavNumber个数。
            ExpandGridViewData(gvCompList2, false, iCav);

            btngvData(true);
        }
        #endregion
    }
}
