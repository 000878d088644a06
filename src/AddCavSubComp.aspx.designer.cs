namespace MMS
{
    public partial class AddCavSubComp
    {
        protected global::System.Web.UI.HtmlControls.HtmlHead Head1;
        protected global::System.Web.UI.HtmlControls.HtmlForm form1;
        protected global::AjaxControlToolkit.ToolkitScriptManager toolkitScriptManager1;
        protected global::System.Web.UI.WebControls.HiddenField hfSeqCode;
        protected global::SelteRia.UserControl.MasterFunctionControlBarMMS MasterFunctionControlBarMMS;
        protected global::System.Web.UI.WebControls.Label lblMsg;
        protected global::System.Web.UI.WebControls.Label Lbl_CompName;
        protected global::System.Web.UI.WebControls.DropDownList ddlCompName;
        protected global::System.Web.UI.WebControls.Label Lbl_MoldSide;
        protected global::System.Web.UI.WebControls.DropDownList ddlMoldSide;
        protected global::System.Web.UI.WebControls.Label Label6;
        protected global::System.Web.UI.WebControls.TextBox TxtLaserCode;
        protected global::System.Web.UI.WebControls.Label Lbl_DrawVer;
        protected global::System.Web.UI.WebControls.TextBox TxtDrawVer;
        protected global::System.Web.UI.WebControls.Label Lbl_ModelNo;
        protected global::System.Web.UI.WebControls.DropDownList ddlModelNo;
        protected global::System.Web.UI.WebControls.Label Lbl_ModelVer;
        protected global::System.Web.UI.WebControls.DropDownList ddlModelVer;
        protected global::System.Web.UI.WebControls.Label Lbl_MoldCategory;
        protected global::System.Web.UI.WebControls.DropDownList ddlMoldCategory;
        protected global::System.Web.UI.WebControls.Label Label5;
        protected global::System.Web.UI.WebControls.DropDownList ddlProductName;
        protected global::System.Web.UI.WebControls.Label Label13;
        protected global::System.Web.UI.WebControls.TextBox TxtCavityNum;
        protected global::System.Web.UI.WebControls.Label Label16;
        protected global::System.Web.UI.WebControls.DropDownList ddlStatus;
        protected global::System.Web.UI.WebControls.Label Label7;
        protected global::System.Web.UI.WebControls.TextBox txtManuDate;
        protected global::System.Web.UI.WebControls.Label Label14;
        protected global::System.Web.UI.WebControls.TextBox TxtWorker;
        protected global::System.Web.UI.WebControls.Label Label15;
        protected global::System.Web.UI.WebControls.TextBox txtManuEquip;
        protected global::System.Web.UI.WebControls.TextBox txt_Comment;
    }
}
