/*
 * Maintains mold basis records. A product, mold version and category picked from cascading
 * drop-downs are looked up, loaded into the edit fields and saved back through MoldBasisBLL.
 * Page_Load binds the lists once, and later selections cascade through BindMoldVer and
 * BindMoldCategory. btnQuery_Click switches Mode to Edit and, for lens molds, builds a per-lens
 * name dictionary in Session["pStruct"] with the lens count in Session["pno"]. SaveButton_Click
 * reads that session state, while CleanAll and PNum_TextChanged clear it. The ProductNameSetting
 * app setting decides whether lens names are handled on this page at all.
 */
using System;
using System.Collections.Generic;
using System.Web;
using System.Web.UI;
using System.Web.UI.WebControls;
using System.Data;
using Pat.MMSBLL;
using Pat.MMSModel;
using Systex.Common;
using System.Configuration;

namespace MMS
{
    public class MoldBasic : Pat.MMSBLL.PageBase
    {
        protected System.Web.UI.HtmlControls.HtmlHead Head1;
        protected System.Web.UI.HtmlControls.HtmlForm form1;
        protected AjaxControlToolkit.ToolkitScriptManager ToolkitScriptManager1;
        protected System.Web.UI.WebControls.Label lblProduct;
        protected System.Web.UI.WebControls.DropDownList ddlProduct;
        protected System.Web.UI.WebControls.Label lblMold;
        protected System.Web.UI.WebControls.DropDownList ddlMold;
        protected System.Web.UI.WebControls.Label lblFanNo;
        protected System.Web.UI.WebControls.DropDownList ddlFanNo;
        protected System.Web.UI.WebControls.ImageButton btnQuery;
        protected System.Web.UI.WebControls.HiddenField hfMoldCode;
        protected SelteRia.UserControl.MasterFunctionControlBarMMS MasterFunctionControlBarMMS;
        protected System.Web.UI.WebControls.Label lblMsg;
        protected System.Web.UI.HtmlControls.HtmlTable tbData;
        protected System.Web.UI.WebControls.RadioButtonList rbMoldType;
        protected System.Web.UI.WebControls.Label Label1;
        protected System.Web.UI.WebControls.TextBox txtProduct;
        protected System.Web.UI.WebControls.Label Label6;
        protected System.Web.UI.WebControls.TextBox txtMold;
        protected AjaxControlToolkit.FilteredTextBoxExtender txtMold_FilteredTextBoxExtender;
        protected System.Web.UI.WebControls.Label Label8;
        protected System.Web.UI.WebControls.TextBox txtCaveNum;
        protected AjaxControlToolkit.FilteredTextBoxExtender FilteredTextBoxExtender;
        protected System.Web.UI.WebControls.Label Label3;
        protected System.Web.UI.WebControls.TextBox txtPNum;
        protected AjaxControlToolkit.FilteredTextBoxExtender FilteredTextBoxExtender1;
        protected System.Web.UI.WebControls.Button BtnOpenProductName;
        protected System.Web.UI.WebControls.Label Label7;
        protected System.Web.UI.WebControls.DropDownList ddlStatus;
        protected System.Web.UI.WebControls.Label Label4;
        protected System.Web.UI.WebControls.DropDownList ddlEnabled;
        protected System.Web.UI.WebControls.Menu Menu1;
        protected System.Web.UI.WebControls.MultiView MultiView1;
        protected System.Web.UI.WebControls.View View1;
        protected System.Web.UI.WebControls.View View2;
        protected System.Web.UI.WebControls.View View3;
        protected System.Web.UI.WebControls.View View4;
        protected System.Web.UI.WebControls.View View5;

        /// <summary>
        /// The struct belongs to this request's page alone; per-user state is kept across requests
        /// in Session["pStruct"].
        /// </summary>
        public Pat.MMSBLL.PageBase.ProdNameStruct ss = new Pat.MMSBLL.PageBase.ProdNameStruct();
        /// <summary>
        /// Kept in view state so it survives postbacks. With nothing stored it reads "Add".
        /// btnQuery_Click is the only code here that sets it, always to "Edit", and nothing on this
        /// page sets it back, not even the Add or Return buttons.
        /// </summary>
        public string Mode
        {
            get {
                return ViewState["Mode"] != null ? Convert.ToString(ViewState["Mode"]) : "Add";
            }
            set {
                ViewState["Mode"] = value;
            }
        }

        protected void Page_Load(object sender, EventArgs e)
        {
            if (!IsPostBack)
            {
                // ToString is called directly, so ProductNameSetting must exist in appSettings.
                // Only the exact, case-sensitive text "True" hides the product-name button.
                string productNameSetting = System.Configuration.ConfigurationManager.AppSettings["ProductNameSetting"].ToString();
                if (productNameSetting.Equals("True")) {
                BtnOpenProductName.Visible = false;
                }

                // An Expires of -1 marks the response as already expired, so the browser fetches
                // the page again instead of showing a cached copy.
                Response.Expires = -1;
                InitControl();
                // Order matters: BindProduct must fill ddlProduct before BindMoldVer reads its
                // selected value, and BindMoldVer in turn fills the category list.
                BindProduct();
                BindMoldVer();
                BindMoldStatus();
            }
        }
        private void InitControl()
        {
            // Shows Add, Save and Return and hides Excel, Edit and Exit. The Exit tooltip is set
            // even though that button stays hidden.
            this.MasterFunctionControlBarMMS.AddButton.Visible = true;
            this.MasterFunctionControlBarMMS.ExcelButton.Visible = false;
            this.MasterFunctionControlBarMMS.SaveButton.Visible = true;
            this.MasterFunctionControlBarMMS.ReturnButton.Visible = true;
            this.MasterFunctionControlBarMMS.EditButton.Visible = false;
            this.MasterFunctionControlBarMMS.ExitButton.Visible = false;
            this.MasterFunctionControlBarMMS.ReturnButton.ToolTip = "撤销";
            this.MasterFunctionControlBarMMS.ExitButton.ToolTip = "返回";
            this.MasterFunctionControlBarMMS.FunctionTitleText = "模具基本资料维护";
        }

        protected override void OnInit(EventArgs e)
        {
            // Handlers are attached on every request, postbacks included, and before base.OnInit,
            // so they are in place when the toolbar's postback events are raised. Exit gets no
            // handler here.
            this.MasterFunctionControlBarMMS.AddButton.Click += new System.Web.UI.ImageClickEventHandler(this.btnAdd_Click);
            this.MasterFunctionControlBarMMS.SaveButton.Click += new System.Web.UI.ImageClickEventHandler(this.SaveButton_Click);
            this.MasterFunctionControlBarMMS.ReturnButton.Click += new System.Web.UI.ImageClickEventHandler(this.ReturnButton_Click);

            base.OnInit(e);
        }
        /// <summary>
        /// Adds hover highlighting to data rows only. The old background is kept in the script
        /// variable aa for onmouseout to restore. Any exception is caught and ignored.
        /// </summary>
        protected void gvData_RowCreated(object sender, GridViewRowEventArgs e)
        {
            try
            {
                DataControlRowType type = e.Row.RowType;
                if (type != DataControlRowType.DataRow)
                {
                    return;
                }
                e.Row.Attributes.Add("onmouseover", "aa=this.style.backgroundColor;this.style.backgroundColor='#B7B7B7';");
                e.Row.Attributes.Add("onmouseout", "this.style.backgroundColor=aa;");
            }
            catch (Exception exception)
            {

            }
        }

        protected void btnQuery_Click(object sender, ImageClickEventArgs e)
        {
            // The LENS entry in ddlFanNo stands for all numeric lens categories, so it is sent as
            // an empty category. If no rows come back, nothing on the form changes and Mode keeps
            // its value.
            DataTable dt = MoldBasisBLL.QueryConditionMoldInfo(ddlProduct.SelectedValue, ddlMold.SelectedValue, ddlFanNo.SelectedValue.Trim() == "LENS" ? "" : ddlFanNo.SelectedValue.Trim(),"");
            if (dt != null && dt.Rows.Count > 0)
            {
                Mode = "Edit";
                // A single row with a non-numeric category is a non-lens mold: its values fill the
                // form and the lens-count field is locked. Several rows, or one numeric row, take
                // the lens branch.
                if(dt.Rows.Count ==1 && !IsNumber(dt.Rows[0]["MOLDCATEGORY"].ToString().Trim()))
                {
                    txtProduct.Text = dt.Rows[0]["ModelNo"].ToString();
                    txtMold.Text = dt.Rows[0]["MoldVer"].ToString();
                    txtCaveNum.Text = dt.Rows[0]["MoldCavs"].ToString();
                    this.rbMoldType.SelectedValue = dt.Rows[0]["MOLDCATEGORY"].ToString().Trim();
                    BtnOpenProductName.Visible = false;
                    txtPNum.Enabled = false;
                    txtPNum.CssClass = "CSReadOnlyControl";
                    ddlEnabled.SelectedValue = dt.Rows[0]["Opening"].ToString().Trim();
                    // The status list is rebound before StatusCode is selected, so the value is
                    // looked up in a freshly loaded list.
                    BindMoldStatus();
                    ddlStatus.SelectedValue = dt.Rows[0]["StatusCode"].ToString().Trim();
                }
                else
                {
                    txtProduct.Text = dt.Rows[0]["ModelNo"].ToString();
                    txtMold.Text = dt.Rows[0]["MoldVer"].ToString();
                    txtCaveNum.Text = dt.Rows[0]["MoldCavs"].ToString();
                    // Lens rows carry lens numbers as their category, not a radio value, so the
                    // radio list is set to LENS directly.
                    rbMoldType.SelectedValue ="LENS";
                    // Unlike the non-lens branch, this shows the product-name button again unless
                    // ProductNameSetting is "True".
                    string productNameSetting = System.Configuration.ConfigurationManager.AppSettings["ProductNameSetting"].ToString();
                    if (productNameSetting.Equals("True"))
                    {
                        BtnOpenProductName.Visible = false;
                    }
                    else
                    {
                        BtnOpenProductName.Visible = true;
                    }                    
                    txtPNum.Enabled = true;
                    txtPNum.CssClass = "CSInputControl";
                    ddlEnabled.SelectedValue = dt.Rows[0]["Opening"].ToString().Trim();
                    BindMoldStatus();
                    ddlStatus.SelectedValue = dt.Rows[0]["StatusCode"].ToString().Trim();

                    txtPNum.Text = dt.Rows[0]["LensNum"].ToString();
                    // LensNum must parse as an integer, or int.Parse throws. It is the lens count
                    // N that sizes the dictionary and is copied to Session["pno"] as an int.
                    ss.ProdNumber = int.Parse(dt.Rows[0]["LensNum"].ToString());
                    ss.ProdDic = new Dictionary<string, string>();
                    Session["pno"] = ss.ProdNumber;

                    // Seeds keys "1" to "N" with empty names. For example, LensNum 3 gives
                    // {"1":"", "2":"", "3":""}.
                    for (int i = 1; i <= ss.ProdNumber; i++)
                    {
                        if (!ss.ProdDic.ContainsKey(i.ToString()))
                        {
                            ss.ProdDic.Add(i.ToString(), "");
                        }
                    }
                    // Each numeric-category row whose number is still a plain key replaces that
                    // key with MoldCode_category holding the row's ProductName. For example,
                    // MoldCode M01 with category 2 turns key "2" into "M01_2". Categories above N,
                    // and repeats of one already replaced, are skipped because their plain key is
                    // gone.
                    for (int i = 0; i < dt.Rows.Count; i++)
                    {
                        if (IsNumber(dt.Rows[i]["MOLDCATEGORY"].ToString().Trim()))
                        {
                            int j = int.Parse(dt.Rows[i]["MOLDCATEGORY"].ToString());
                            if (ss.ProdDic.ContainsKey(j.ToString()))
                            {
                                ss.ProdDic.Remove(j.ToString());
                                string strProName = dt.Rows[i]["MoldCode"].ToString().Trim() + "_" + dt.Rows[i]["MOLDCATEGORY"].ToString().Trim();
                                if (!ss.ProdDic.ContainsKey(strProName))
                                {
                                    ss.ProdDic.Add(strProName.Trim(), dt.Rows[i]["ProductName"].ToString());
                                }
                            }
                        }

                    }
                    // Stored in session so later postbacks (the name button and SaveButton_Click)
                    // can read it. Prefixed keys mark stored lenses, and plain number keys mark
                    // lenses with no row.
                    Session["pStruct"] = ss;
                }
                // Both branches lock the key fields. Status and the enabled flag stay editable
                // because SettingUI never touches ddlStatus or ddlEnabled.
                SettingUI(false);
                Mode = "Edit";
            }
        }

        private void ReturnButton_Click(object sender, ImageClickEventArgs e)
        {
            // Same reset as btnAdd_Click: the form and session state are cleared and the key
            // fields unlocked, while Mode stays as it was.
            CleanAll();
            SettingUI(true);
        }

        protected void BtnOpenProductName_Click(object sender, EventArgs e)
        {
            if (txtPNum.Text.Trim().Length < 1)
            {
                lblMsg.Text = "请输入p数才可设定产品名称！";
            }
            else
            {
                // In Edit mode p stays 0 and the stored struct is reloaded into ss, so the dialog
                // receives pno=0. In any other mode p is the typed count, and Convert.ToInt16
                // throws on non-numeric text or values above 32767.
                int p = 0;
                if (Mode == "Edit")
                {
                    if (Session["pStruct"] != null)
                    {
                        ss = (Pat.MMSBLL.PageBase.ProdNameStruct)Session["pStruct"];
                    }
                }
                else
                {
                    p = Convert.ToInt16(txtPNum.Text.Trim());
                }

                string extCmd = "window.showModalDialog('EditMoldProName.aspx?pno=" + p.ToString() + "',window,'dialogTop=100px;dialogLeft=300px;dialogWidth=300px;dialogHeight=300px;');";
                // ScriptManager.RegisterStartupScript makes the script run after partial postbacks
                // as well as full ones. A second registration with the same type and key
                // "myscript" in one request is ignored.
                System.Web.UI.ScriptManager.RegisterStartupScript(this, GetType(), "myscript", extCmd, true);
            }
        }

        private void ExitButton_Click(object sender, ImageClickEventArgs e)
        {
            // The path starts at the site root rather than the application root, unlike a "~/"
            // path.
            Page.Response.Redirect("/basicInfo/MoldInfoList.aspx");
        }

        protected void Menu1_MenuItemClick(object sender, MenuEventArgs e)
        {

        } 

        /// <summary>
        /// Validates the form, then saves. A numeric lens count saves each named lens through
        /// Session["pStruct"], or with ProductNameSetting "True" lenses 1..N without names;
        /// otherwise a single row with category 0 is saved.
        /// </summary>
        protected void SaveButton_Click(Object sender, System.EventArgs e)
        {
            // s holds whatever btnQuery_Click or the name dialog left in Session["pStruct"]. The
            // loop below treats a null ProdDic as empty.
            Pat.MMSBLL.PageBase.ProdNameStruct s = new Pat.MMSBLL.PageBase.ProdNameStruct();
            if (Session["pStruct"] != null)
            {
                s = (Pat.MMSBLL.PageBase.ProdNameStruct)Session["pStruct"];
            }

            lblMsg.Text = "";
            // Checks run in order and stop at the first failure, each writing its message to
            // lblMsg. The model must have at least 6 characters, the mold version must be present,
            // the cavity count must be present, and LENS needs a lens count. Only the empty-mold
            // check also sends a client message.
            if (txtProduct.Text.Trim().Length < 6)
            {
                lblMsg.Text = "机种必须为6码以上，请确认！";
                return;
            }
            else if (txtMold.Text.Trim().Length == 0)
            {
                lblMsg.Text = "模别不能为空，请确认！";
                this.WriteClientMessage(Page, Systex.Common.Common.MessageType.error, "模别不能为空，请确认！");
                return;
            }
            else if (txtCaveNum.Text.Trim().Length == 0)
            {
                lblMsg.Text = "穴数不能为空，请确认！";
                return;
            }
            else if ((txtCaveNum.Text.Trim() != "4") && (txtCaveNum.Text.Trim() != "8") && (txtCaveNum.Text.Trim() != "16") && (txtCaveNum.Text.Trim() != "32"))
            {
                lblMsg.Text = "穴数只能为4、8、16、32穴，请确认！";
                return;
            }
            else
            {
                if (rbMoldType.SelectedValue == "LENS")
                {
                    if (txtPNum.Text.Trim().Length == 0)
                    {
                        lblMsg.Text = "P数不能为空，请确认！";
                        return;
                    }
                }
            }

            MoldBasisInfo mo = new MoldBasisInfo();

            // Model and mold version are saved trimmed and upper-cased. Lensnum is set only when
            // text was entered, otherwise it keeps the model's default. Creator and Modifier both
            // take the login user.
            mo.Modelno = txtProduct.Text.Trim().ToUpper();
            mo.Moldver = txtMold.Text.Trim().ToUpper();
            mo.Moldcategory = rbMoldType.SelectedValue;
            mo.Moldcavs = txtCaveNum.Text.Trim();
            if (txtPNum.Text.Trim().Length > 0)
            {
                mo.Lensnum = txtPNum.Text.Trim();
            }
            mo.Opening = ddlEnabled.SelectedValue;
            mo.Statuscode = ddlStatus.SelectedValue;
            mo.Factory = ConfigurationManager.AppSettings["FactoryType"].ToString();
            mo.Creator = mo.Modifier = base.GetLoginUser();
            mo.Comment = "";

            // The branch follows whether IsNumber accepts the lens-count text, not the radio
            // button. A locked field that still holds a number after switching away from LENS
            // therefore takes the lens path.
            if (IsNumber(txtPNum.Text.Trim()))
            {
                string productNameSetting = System.Configuration.ConfigurationManager.AppSettings["ProductNameSetting"].ToString();
                if (productNameSetting.Equals("True"))
                {
                    // Product names are not set on this page: lenses 1..N are saved without one,
                    // and a stored lens is updated and keeps its name.
                    bool bSaved = true;
                    // bSaved is combined after the call, so every lens is attempted even after a
                    // failure. For example, with N=3 and lens 2 failing, lens 3 is still saved and
                    // the failure message is shown.
                    for (int i = 1; i <= int.Parse(txtPNum.Text.Trim()); i++)
                    {
                        mo.Moldcategory = i.ToString();
                        DataTable dtQuery = MoldBasisBLL.QueryMoldInfo(mo);
                        bSaved = (dtQuery != null && dtQuery.Rows.Count > 0 ? MoldBasisBLL.UpdateSingleMoldInfo(mo) : MoldBasisBLL.InsertOneMoldBasis(mo, i, "")) && bSaved;
                    }
                    lblMsg.Text = bSaved ? "机种模具资料保存成功！" : "机种模具资料保存失败！";
                }
                else
                {
                    bool bSaved = false;
                    foreach (KeyValuePair<string, string> kvp in s.ProdDic ?? new Dictionary<string, string>())
                    {
                        // Only entries with a non-empty name are saved, so lenses never named are
                        // skipped entirely. If every entry is skipped, lblMsg stays blank.
                        if (kvp.Value.Length > 0)
                        {
                            // When CutstringBefore yields text, the key came from a stored row:
                            // that text becomes the MoldCode to update and CutstringEnd the
                            // category. Otherwise the entry is a new lens.
                            if (base.CutstringBefore(kvp.Key).Trim().Length > 0)
                            {
                                string sMoldCode = base.CutstringBefore(kvp.Key).Trim();
                                mo.Moldcategory = base.CutstringEnd(kvp.Key).Trim();
                                mo.ProductName = kvp.Value;
                                mo.Moldcode = sMoldCode;
                                bool bUpdated = MoldBasisBLL.UpdateSingleMoldInfo(mo);
                                // lblMsg is overwritten on every entry, so only the outcome of the
                                // last entry processed is shown.
                                if(bUpdated)
                                {
                                    lblMsg.Text = "机种模具资料更新成功！";
                                }
                                else
                                {
                                    lblMsg.Text = "机种模具资料更新失败！";
                                }
                            }
                            else
                            {
                                mo.Moldcategory = base.CutstringEnd(kvp.Key).Trim();
                                mo.ProductName = kvp.Value;
                                // The duplicate check queries with the name and category just set
                                // on mo. A match stops this entry but not the loop.
                                DataTable dtQuery = MoldBasisBLL.QueryMoldInfo(mo);
                                if(dtQuery!=null && dtQuery.Rows.Count > 0)
                                {
                                    lblMsg.Text = "机种模具资料已重复存在！";
                                    bSaved = false;
                                }
                                else
                                {
                                    string MoldCat = base.CutstringEnd(kvp.Key).Trim();
                                    // CutstringEnd of the key must parse as an int for the
                                    // insert's category argument, or int.Parse throws.
                                    bool bInserted = MoldBasisBLL.InsertOneMoldBasis(mo, int.Parse(MoldCat), kvp.Value);
                                    bSaved = bInserted;
                                    lblMsg.Text = bInserted ? "机种模具资料新增成功！" : "机种模具资料新增失败！";
                                    // This runs inside the loop, clearing the text boxes and
                                    // Session["pStruct"] after this insert. The loop keeps
                                    // iterating over s, which was read before the clear, and
                                    // lblMsg keeps the message set just above.
                                    CleanAll();
                                }
                            } 
                        }
                    }
                }
            }
            else
            {
                mo.ProductName = "";
                // With an empty product name, this looks for an existing row and updates it when
                // there is one.
                DataTable dtQuery = MoldBasisBLL.QueryMoldInfo(mo); //模具表
                if (dtQuery != null && dtQuery.Rows.Count > 0)
                {
                    lblMsg.Text = MoldBasisBLL.UpdateSingleMoldInfo(mo) ? "资料更新成功" : "资料更新失败";
                }
                else
                {
                        // New non-lens rows are inserted with category index 0 and an empty name.
                        // Only a successful insert clears the form; an update leaves the entered
                        // values in place.
                        bool bInserted = MoldBasisBLL.InsertOneMoldBasis(mo, 0, mo.ProductName);
                        if (bInserted)
                        {
                            lblMsg.Text = "机种模具资料新增成功！";
                            CleanAll();
                        }
                        else
                        {
                            lblMsg.Text = "机种模具资料新增失败！"; 
                        }
                }
            }
        }

        protected void btnAdd_Click(object sender, EventArgs e)
        {
            // Wired to the toolbar's Add button in OnInit. This resets fields and session state
            // but not Mode.
            CleanAll();
            SettingUI(true);
        }

        /// <summary>
        /// True unlocks the key inputs and false locks them. The four text boxes also switch
        /// between the input and read-only CSS classes, while the radio list only changes Enabled.
        /// True re-enables txtPNum even when the mold type is not LENS.
        /// </summary>
        public void SettingUI(bool Flag)
        {
            txtProduct.Enabled = Flag;
            txtMold.Enabled = Flag;
            txtCaveNum.Enabled = Flag;
            txtPNum.Enabled = Flag;
            rbMoldType.Enabled = Flag;
            if (Flag)
            {
                txtProduct.CssClass = "CSInputControl";
                txtMold.CssClass = "CSInputControl";
                txtCaveNum.CssClass = "CSInputControl";
                txtPNum.CssClass = "CSInputControl";
            }
            else
            {
                txtProduct.CssClass = "CSReadOnlyControl";
                txtMold.CssClass = "CSReadOnlyControl";
                txtCaveNum.CssClass = "CSReadOnlyControl";
                txtPNum.CssClass = "CSReadOnlyControl";
            }
        }

        private void BindMoldStatus()
        {
            // The list is rebound on every call, showing CODENAME with CODE as the value. Clearing
            // first drops any previous selection, so callers choose a status after this returns.
            System.Data.DataTable dt = MoldBasisBLL.BindMoldStatus();
            ddlStatus.Items.Clear();
            ddlStatus.DataSource = dt;
            ddlStatus.DataTextField = "CODENAME";
            ddlStatus.DataValueField = "CODE";
            ddlStatus.DataBind();

        }

        protected void rbMoldType_OnSelectedIndexChanged(object sender, EventArgs e)
        {
            // Only LENS lets the lens count be typed. Other types lock the field but keep its
            // text, which SaveButton_Click still reads.
            if (this.rbMoldType.SelectedValue == "LENS")
            {
                txtPNum.Enabled = true;
                txtPNum.CssClass = "CSInputControl";
            }
            else
            {
                txtPNum.Enabled = false;
                txtPNum.CssClass = "CSReadOnlyControl";
            }
        }

        private void CleanAll()
        {
            
            // Resets the edit fields and the two session keys shared with the name dialog and the
            // save path. Mode, the search drop-downs and lblMsg are left as they are, so a message
            // written before the call stays visible.
            txtProduct.Text = string.Empty;
            txtMold.Text = string.Empty;
            txtCaveNum.Text = string.Empty;
            txtPNum.Text = string.Empty;
            ss = new Pat.MMSBLL.PageBase.ProdNameStruct();
            Session["pno"] = null;
            Session["pStruct"] = null;
            ddlStatus.SelectedIndex = 0;
            ddlEnabled.SelectedIndex = 0;
            rbMoldType.SelectedIndex = 0;
        }

        #region Product Name Set
        protected void ddlProduct_SelectedIndexChanged(object sender, EventArgs e)
        {
            // Both dependent lists are emptied first, so a blank product or one with no molds
            // leaves no stale entries. Otherwise the first mold version is selected by default
            // after binding, and its categories are filled.
            ddlMold.Items.Clear();
            ddlFanNo.Items.Clear();
            if (ddlProduct.SelectedValue == "")
                return;
            System.Data.DataTable dt = BasicBLL.QueryMoldByProduct(ddlProduct.SelectedValue);
            if (dt != null && dt.Rows.Count > 0)
            {
                ddlMold.Items.Clear();
                ddlMold.DataSource = dt;
                ddlMold.DataTextField = "MOLDVER";
                ddlMold.DataValueField = "MOLDVER";
                ddlMold.DataBind();
                BindMoldCategory();
            }
        }

        private void BindProduct()
        {
            // MODELNO serves as both text and value. The first item becomes the selection that
            // BindMoldVer uses on first load.
            System.Data.DataTable dt = BasicBLL.QueryProduct();
            ddlProduct.Items.Clear();
            ddlProduct.DataSource = dt;
            ddlProduct.DataTextField = "MODELNO";
            ddlProduct.DataValueField = "MODELNO";
            ddlProduct.DataBind();
        }

        private void BindMoldVer()
        {
            // Unlike ddlProduct_SelectedIndexChanged, this does not clear ddlMold or ddlFanNo when
            // no molds are found.
            if (ddlProduct.SelectedValue == "")
                return;
            System.Data.DataTable dt = BasicBLL.QueryMoldByProduct(ddlProduct.SelectedValue);
            if (dt != null && dt.Rows.Count > 0)
            {
                ddlMold.Items.Clear();
                ddlMold.DataSource = dt;
                ddlMold.DataTextField = "MOLDVER";
                ddlMold.DataValueField = "MOLDVER";
                ddlMold.DataBind();

                BindMoldCategory();
            }
        }

        protected void ddlMold_SelectedIndexChanged(object sender, EventArgs e)
        {
            BindMoldCategory();
        }
        /// <summary>
        /// Every numeric category collapses into one LENS item, and each other category appears
        /// once. An existing item with the same value is removed before each add, so a repeat moves
        /// to the end. For example, categories 1, A, 2 give A then LENS.
        /// </summary>
        private void BindMoldCategory()
        {
            ddlFanNo.Items.Clear();
            if (ddlMold.SelectedValue == "" || ddlProduct.SelectedValue == "")
                return;

            System.Data.DataTable dt = BasicBLL.QueryMoldCategoryByProductAndMold(ddlProduct.SelectedValue, ddlMold.SelectedValue);
            if (dt != null && dt.Rows.Count > 0)
            {
                ddlFanNo.Items.Clear();
                for (int i = 0; i < dt.Rows.Count; i++)
                {
                    System.Web.UI.WebControls.ListItem li;
                    if (IsNumber(dt.Rows[i]["MOLDCATEGORY"].ToString().Trim()))
                    {
                        li = new System.Web.UI.WebControls.ListItem();
                        // Session["SysLang"] must be set once any numeric category appears, or
                        // ToString throws. Only "zh-CN" selects the Chinese label.
                        if (Session["SysLang"].ToString().Equals("zh-CN"))
                        {
                            li.Text = "镜片";
                        }
                        else
                        {
                            li.Text = "LENS";
                        }
                        li.Value = "LENS";
                        // Removing inside this forward loop is sound because the remove-before-add
                        // rule keeps at most one item per value in the list.
                        for (int j = 0; j < ddlFanNo.Items.Count; j++)
                        {
                            if (ddlFanNo.Items[j].Value == li.Value)
                            {
                                ddlFanNo.Items.Remove(ddlFanNo.Items[j]);
                            }
                        }
                        ddlFanNo.Items.Add(li);
                    }
                    else
                    {
                        li = new System.Web.UI.WebControls.ListItem();
                        li.Text = dt.Rows[i]["MOLDCATEGORY"].ToString().Trim();
                        li.Value = dt.Rows[i]["MOLDCATEGORY"].ToString().Trim();
                        for (int j = 0; j < ddlFanNo.Items.Count; j++)
                        {
                            if (ddlFanNo.Items[j].Value == li.Value)
                            {
                                ddlFanNo.Items.Remove(ddlFanNo.Items[j]);
                            }
                        }
                        ddlFanNo.Items.Add(li);
                    }
                }
            }
        }

        #endregion
        /// <summary>
        /// Empty text leaves the session as it was. Otherwise Session["pno"] takes the count as a
        /// string (btnQuery_Click stores an int), and the names built by btnQuery_Click are
        /// dropped, so SaveButton_Click no longer sees them.
        /// </summary>
        protected void PNum_TextChanged(object sender, EventArgs e)
        {
            if (txtPNum.Text.Trim().Length < 1)
            {
                lblMsg.Text = "请输入p数才可设定产品名称！";
            }
            else
            {
                Session["pno"] = txtPNum.Text.Trim();
                Session["pStruct"] = null;
            }
        }

    }
}
