/*
 * Adds mold component records through a form. The form also loads an existing record for display
 * when the page is opened with a SysNo query value. On first load, Page_Load picks Add or Edit
 * mode, which Mode keeps in ViewState. InitControl then either resets the form to defaults through
 * ResetUI or fills it through BindEditInfo, and sets the toolbar buttons for that mode. The Bind
 * helpers refill a drop-down list and then select a given value, and SettingInfo shrinks the
 * version, category and product lists to a single ALL item whenever the model is ALL.
 * SaveButton_Click validates the inputs, builds and inserts a CompBasisInfo for each sequence
 * number, and resets the form, while ExitButton_Click reloads the calling window and closes this
 * one.
 */
using System;
using System.Data;
using System.Configuration;
using System.Web;
using System.Web.Security;
using System.Web.UI;
using System.Web.UI.WebControls;
using System.Web.UI.WebControls.WebParts;
using System.Web.UI.HtmlControls;
using MMS.GSEO;
using Pat.MMSBLL;
using Pat.MMSModel;
using System.Collections.ObjectModel;
using SelteRia.UserControl;

namespace MMS
{
    public partial class AddCavSubComp : PageBase
    {

        public string Mode
        {
            get
            {
                // ViewState keeps the mode across postbacks; while nothing is stored yet, the page
                // counts as Add mode.
                return this.ViewState["Mode"] != null ? Convert.ToString(this.ViewState["Mode"]) : "Add";
            }
            set
            {
                this.ViewState["Mode"] = value;
            }

        }
        protected void Page_Load(object sender, EventArgs e)
        {

            if (!IsPostBack)
            {
                //加载零件类别，模具状态列表    
                string sToday = DateTime.Now.ToString("d");
                // The "d" format follows the current culture, so the result has "-" separators
                // only where that culture uses "/", for example a short date of M/d/yyyy becomes
                // M-d-yyyy.
                sToday = sToday.Replace("/", "-");
                this.txtManuDate.Text = sToday;

                // A SysNo value means an existing record is opened; it is kept in hfSeqCode so
                // that InitControl can load it on this request.
                if (Request.QueryString["SysNo"] != null)
                {
                    //--修改解決download csv文文件報錯的問題
                    Response.Expires = -1;

                    this.Mode = "Edit";


                    hfSeqCode.Value = Request.QueryString["SysNo"];
                }
                else
                {
                    this.Mode = "Add";
                }
                // Runs after Mode is set, because InitControl uses Mode to choose between
                // resetting the form and loading the record.
                InitControl();
            }
        }




        //模具状态
        private void BindCompStatus(string sValue)
        {
            // Rebuilds the status list from the business layer, showing CODENAME and keeping CODE
            // as each item's value.
            DataTable dtCompStatus = CompBasisBLL.BindCompStatus();
            ddlStatus.Items.Clear();
            ddlStatus.DataSource = dtCompStatus;
            ddlStatus.DataTextField = "CODENAME";
            ddlStatus.DataValueField = "CODE";
            ddlStatus.DataBind();

            // sValue must match one CODE after trimming, because ListControl.SelectedValue throws
            // ArgumentOutOfRangeException for a value that is not in the list.
            ddlStatus.SelectedValue = sValue.Trim();
        }

        //零配件名称
        private void BindCompNameList(string sValue)
        {
            ddlCompName.Items.Clear();

            // The names come from configuration: CompNumber gives the count, and Comp_Key1 to
            // Comp_KeyN give the names, each used as both text and value. With CompNumber "3", the
            // keys Comp_Key1, Comp_Key2 and Comp_Key3 are read in that order, and an empty
            // CompNumber leaves the list empty.
            if (System.Configuration.ConfigurationManager.AppSettings["CompNumber"].ToString().Length > 0)
            {
                // Convert.ToInt16 throws FormatException for a non-numeric count, and a missing
                // Comp_Key entry makes the ToString call on the setting throw.
                int iCompNumber = Convert.ToInt16(System.Configuration.ConfigurationManager.AppSettings["CompNumber"].ToString()); ;
                for (int intCount = 0; intCount < iCompNumber; intCount++)
                {
                    int intCurrentInfo = intCount + 1;
                    string strCompInfo = "Comp_Key" + intCurrentInfo.ToString();
                    strCompInfo = System.Configuration.ConfigurationManager.AppSettings[strCompInfo].ToString();
                    ddlCompName.Items.Insert(intCount, new ListItem(strCompInfo, strCompInfo));

                }
            }

            // As with the status list, the trimmed value must already be one of the configured
            // names.
            ddlCompName.SelectedValue = sValue.Trim();
        }

        //成型件名称
        private void BindProduct(string sValue)
        {
            // An empty model number is treated as ALL, the entry inserted at the top below.
            if (sValue.Trim().Length < 1)
            {
                sValue = "ALL";
            }
            DataTable ProductInfo = BasicBLL.QueryProduct();

            ddlModelNo.Items.Clear();
            ddlModelNo.DataSource = ProductInfo;
            ddlModelNo.DataTextField = "MODELNO";
            ddlModelNo.DataValueField = "MODELNO";
            ddlModelNo.DataBind();
            // ALL is inserted after DataBind, because DataBind replaces the items; this puts it at
            // index 0.
            ddlModelNo.Items.Insert(0, new ListItem("ALL", "ALL"));

            ddlModelNo.SelectedValue = sValue.Trim();

            //查询产品型号的相关信息

            if (ddlModelNo.SelectedValue == "ALL")
            {
                // With ALL selected, the dependent version, category and product lists are reduced
                // to a single ALL entry.
                SettingInfo("SetALL");
            }

        }


        //可固侧
        private void BindMoldSide(string sValue)
        {
            // An empty side leaves the list on whatever it already selects; any other value must
            // exist in the list.
            if (sValue.Trim().Length < 1)
            {

            }
            else
                ddlMoldSide.SelectedValue = sValue.Trim();

        }

        //模具类型，模板版本，成型件名称自动带入
        protected void ddlModelNo_SelectedIndexChanged(object sender, EventArgs e)
        {

            // The version list is cleared first, so a blank model leaves it empty instead of
            // showing the versions of the previous model.
            ddlModelVer.Items.Clear();
            if (ddlModelNo.SelectedValue == "") return;

            //绑定模具版本信息
            DataTable MoldInfo = BasicBLL.QueryMoldByProduct(ddlModelNo.SelectedValue);
            if (MoldInfo != null && MoldInfo.Rows.Count > 0)
            {
                ddlModelVer.Items.Clear();
                ddlModelVer.DataSource = MoldInfo;
                ddlModelVer.DataTextField = "MOLDVER";
                ddlModelVer.DataValueField = "MOLDVER";
                ddlModelVer.DataBind();
                // ALL is appended after the bound versions, so here it is the last item, whereas
                // in the model list it is the first.
                ddlModelVer.Items.Add(new ListItem("ALL", "ALL"));
            }
            //查询产品型号的相关信息
            if (ddlModelNo.SelectedValue == "ALL")
            {
                // Choosing ALL still runs the version query above, but SettingInfo then replaces
                // that result with the single ALL item and also resets the category and product
                // lists.
                SettingInfo("SetALL");
            }

        }

        protected void BindEditInfo(string sSeqCode)
        {
            // Only the first returned row is used; when there are no rows, the form keeps what it
            // already had.
            DataTable dtInfo = CompBasisBLL.GetCompData(sSeqCode);
            if (dtInfo.Rows.Count > 0)
            {
                BindCompStatus(dtInfo.Rows[0]["StatusCode"].ToString());
                BindCompNameList(dtInfo.Rows[0]["CompName"].ToString());
                // BindProduct runs before the text fields are filled; when the stored model is
                // empty or ALL, it shrinks the dependent lists to ALL.
                BindProduct(dtInfo.Rows[0]["ModelNo"].ToString());
                txtManuDate.Text = dtInfo.Rows[0]["WorkingDate"].ToString();
                TxtWorker.Text = dtInfo.Rows[0]["Worker"].ToString();
                txtManuEquip.Text = dtInfo.Rows[0]["EquipCode"].ToString();
                BindMoldSide(dtInfo.Rows[0]["MoldSide"].ToString());
                TxtCavityNum.Text = dtInfo.Rows[0]["CavNo"].ToString();
               
                TxtLaserCode.Text = dtInfo.Rows[0]["LaserCode"].ToString();
                TxtDrawVer.Text = dtInfo.Rows[0]["MoldDrawVer"].ToString();
                txt_Comment.Text = dtInfo.Rows[0]["Comment"].ToString();
 
            }
        }

        //初始化界面数据
        public void ResetUI()
        {
            
            // Only the laser code, drawing version and comment boxes are cleared; worker, date,
            // equipment and cavity number keep their values.
            TxtLaserCode.Text = "";
            TxtDrawVer.Text = "";
           
            txt_Comment.Text = "";
            

           
            // Status "1" and component "模仁" must exist in their lists for these selections to
            // succeed, and model ALL also resets the dependent lists.
            BindCompStatus("1");
            BindCompNameList("模仁");
            BindProduct("ALL");
            
        }

        //设置用户界面
        public void SettingInfo(string OpAction)
        {
            // Only the "SetALL" action is handled; any other value leaves the lists unchanged.
            if (OpAction.Equals("SetALL"))
            {
                ddlModelVer.Items.Clear();
                ddlModelVer.Items.Add(new ListItem("ALL", "ALL"));
                ddlModelVer.SelectedIndex = 0;

                ddlMoldCategory.Items.Clear();
                ddlMoldCategory.Items.Add(new ListItem("ALL", "ALL"));
                ddlMoldCategory.SelectedIndex = 0;

                ddlProductName.Items.Clear();
                ddlProductName.Items.Add(new ListItem("ALL", "ALL"));
                ddlProductName.SelectedIndex = 0;
            }
        }

        private void InitControl()
        {

            // All four toolbar buttons are shown in both modes; the branch below only disables
            // some of them and swaps in their disabled images.
            MasterFunctionControlBarMMS.AddButton.Visible = true;
            MasterFunctionControlBarMMS.ExitButton.Visible = true;
            MasterFunctionControlBarMMS.SaveButton.Visible = true;
            MasterFunctionControlBarMMS.EditButton.Visible = true;

            if (Mode == "Add")
            {
                MasterFunctionControlBarMMS.FunctionTitleText = "新增零配件";
                ResetUI();

                MasterFunctionControlBarMMS.EditButton.Enabled = false;
                MasterFunctionControlBarMMS.EditButton.ImageUrl = "../Images/Toolbar-Edit_Disable.png";
            }
            else
            {
                MasterFunctionControlBarMMS.FunctionTitleText = "编辑零配件";
                // hfSeqCode was filled from SysNo in Page_Load; in this mode the Add and Save
                // buttons are disabled.
                BindEditInfo(hfSeqCode.Value);

                MasterFunctionControlBarMMS.AddButton.Enabled = false;
                MasterFunctionControlBarMMS.AddButton.ImageUrl = "../Images/Toolbar-Add_Disable.png";

                MasterFunctionControlBarMMS.SaveButton.Enabled = false;
                MasterFunctionControlBarMMS.SaveButton.ImageUrl = "../Images/Toolbar-Save_Disable.png";
            }
        }

        protected override void OnInit(EventArgs e)
        {

            // Handlers are attached in OnInit on every request, before base.OnInit, because
            // delegate subscriptions are not kept between requests and a postback's Click event is
            // raised only after initialization and load.
            MasterFunctionControlBarMMS.SaveButton.Click += new ImageClickEventHandler(SaveButton_Click);
            MasterFunctionControlBarMMS.ExitButton.Click += new ImageClickEventHandler(ExitButton_Click);
            base.OnInit(e);
        }

        public void DelButton_Click(object sender, EventArgs e)
        {
        }

        //儲存
        public void SaveButton_Click(object sender, EventArgs e)
        {
           
            // For a DropDownList, Text returns the selected value, so these checks read the
            // selected item's value.
            if (ddlCompName.Text.Trim().Length < 1)
            {
                lblMsg.Text = "零配件名称不可为空，请确认！";
            }
            else
            {
                // Worker, date and equipment are required only for 模仁, the component for which
                // CompName_SelectedIndexChanged enables those fields; each failed check sets
                // lblMsg and returns.
                if (ddlCompName.Text.Equals("模仁"))
                {
                    if (TxtWorker.Text.Trim().Length < 1)
                    {
                        lblMsg.Text = "请输入加工人员名称！";
                        return;
                    }
                    if (txtManuDate.Text.Trim().Length < 1)
                    {
                        lblMsg.Text = "请输入加工日期！";
                        return;
                    }
                    if (txtManuEquip.Text.Trim().Length < 1)
                    {
                        lblMsg.Text = "请输入加工机台名称！";
                        return;
                    }
                }
                
                // A failed mold side or laser code check also only sets lblMsg, and the else
                // branches keep the insert from running.
                if (ddlMoldSide.Text.Trim().Length < 1)
                {
                    lblMsg.Text = "可固侧不可为空，请确认！";

                }
                else
                {
                    
                    // CompCodeLength is a minimum length: with a value of 10, a 12-character
                    // trimmed laser code passes and a 9-character one is rejected. A non-numeric
                    // setting makes Convert.ToInt16 throw.
                    int intCCode = Convert.ToInt16(System.Configuration.ConfigurationManager.AppSettings["CompCodeLength"].ToString());

                    if (TxtLaserCode.Text.Trim().Length < intCCode)
                    {
                        lblMsg.Text = "镭雕码值格式不正确，请确认！";

                    }
                    else
                    {
                        // One CompBasisInfo is built and inserted for each returned sequence
                        // number, which becomes its Seqcode.
                        ReadOnlyCollection<string> SequenceNumbers = CompBasisBLL.GetSequenceNumbers("Test1", 1);
                        for (int i = 0, iCount = SequenceNumbers.Count; i < iCount; i++)
                        {
                            string seqCode = SequenceNumbers[i];
                            CompBasisInfo info = new CompBasisInfo();
                            info.Seqcode = seqCode;
                            info.Compname = ddlCompName.Text;
                            info.Worker = TxtWorker.Text;
                            // An empty date falls back to the current time; other text goes
                            // through Convert.ToDateTime, which parses with the current culture
                            // and throws FormatException when it cannot.
                            info.Workingdate = txtManuDate.Text.Trim().Length < 1 ? DateTime.Now : Convert.ToDateTime(txtManuDate.Text);
                            info.Equipcode = txtManuEquip.Text;
                            info.Moldside = ddlMoldSide.Text.Trim().ToUpper();
                            info.Lasercode = TxtLaserCode.Text;
                            info.Molddrawver = TxtDrawVer.Text;
                            
                            // ALL in any of the four cascading lists is stored as an empty string;
                            // other values are trimmed and upper-cased, so " ab-01 " is stored as
                            // "AB-01".
                            if (ddlModelNo.Text == "ALL")
                                info.Modelno = "";
                            else
                            {
                                info.Modelno = ddlModelNo.Text.Trim().ToUpper();
                            }
                            if (ddlModelVer.Text == "ALL")
                                info.Moldver = "";
                            else
                            {
                                info.Moldver = ddlModelVer.Text.Trim().ToUpper();
                            }
                            if (ddlMoldCategory.Text == "ALL")
                                info.Moldcategory = "";
                            else
                            {
                                info.Moldcategory = ddlMoldCategory.Text.Trim().ToUpper();
                            }

                            if (ddlProductName.Text == "ALL")
                                info.ProductName = "";
                            else
                            {
                                info.ProductName = ddlProductName.Text.Trim().ToUpper();
                            }
                           
                            info.Cavno = TxtCavityNum.Text;
                            
                            info.Statuscode = ddlStatus.SelectedValue;
                            info.Factory = System.Configuration.ConfigurationManager.AppSettings["FactoryType"].ToString();
                            // Creator and Modifier both get the logged-in user from the PageBase
                            // GetLoginUser method.
                            info.Creator = info.Modifier = base.GetLoginUser();


                            info.Comment = txt_Comment.Text;


                            // This handler always inserts; Mode is not checked here.
                            bool bResult = CompBasisBLL.InsertCompInfo(info);
                            if (bResult)
                            {
                                this.lblMsg.Text = "零配件资料新增成功！";
                            }
                            else { this.lblMsg.Text = "零配件资料新增失败！"; }

                            // The form is reset after each insert, whether it succeeded or not,
                            // while lblMsg keeps the outcome message.
                            ResetUI();
                        }
                    }
                }
            }
            
        }

        //關閉
        public void ExitButton_Click(object sender, EventArgs e)
        {
            // The script sets the calling window's href to itself, which reloads that window, and
            // then closes this one; it expects the opener to have passed its window as the dialog
            // argument.
            string js = "window.dialogArguments.location.href=window.dialogArguments.location.href;window.dialogArguments.location.reload;window.close();";
            // The final true makes ScriptManager wrap the code in script tags, and the "myscript"
            // key stops the same script from being registered twice in one response.
            ScriptManager.RegisterStartupScript(this, this.GetType(), "myscript", js, true);
        }

        protected void CompName_SelectedIndexChanged(object sender, EventArgs e)
        {
            // A blank selection leaves the three fields as they are.
            if (ddlCompName.SelectedValue == "")
            {
            }
            else if (ddlCompName.SelectedValue=="模仁")
            {                
                    // 模仁 enables worker, date and equipment and gives them the input style; any
                    // other component disables them with the read-only style, which matches the
                    // save checks that require these fields only for 模仁.
                    TxtWorker.Enabled = true;
                    TxtWorker.CssClass = "CSInputControl";
                    txtManuDate.Enabled = true;
                    txtManuDate.CssClass = "CSInputControl";
                    txtManuEquip.Enabled = true ;
                    txtManuEquip.CssClass = "CSInputControl";
             }
            else
            {
                TxtWorker.Enabled = false;
                TxtWorker.CssClass = "CSReadOnlyControl";
                txtManuDate.Enabled = false;
                txtManuDate.CssClass = "CSReadOnlyControl";
                txtManuEquip.Enabled = false;
                txtManuEquip.CssClass = "CSReadOnlyControl";
        }
    }
    }
}
