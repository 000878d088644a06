namespace MMS
{
    public partial class EditMoldProName
    {
        protected global::System.Web.UI.HtmlControls.HtmlHead Head1;
        protected global::System.Web.UI.HtmlControls.HtmlForm form1;
        protected global::System.Web.UI.WebControls.HiddenField hid1;
        protected global::System.Web.UI.WebControls.Label lbl_ProNumHeader;
        protected global::System.Web.UI.WebControls.Label Label1;
        protected global::System.Web.UI.WebControls.Label lbl_len1;
        protected global::System.Web.UI.WebControls.TextBox txt_Lens1;
        protected global::System.Web.UI.WebControls.Label lbl_len2;
        protected global::System.Web.UI.WebControls.TextBox txt_Lens2;
        protected global::System.Web.UI.WebControls.Label lbl_len3;
        protected global::System.Web.UI.WebControls.TextBox txt_Lens3;
        protected global::System.Web.UI.WebControls.Label lbl_len4;
        protected global::System.Web.UI.WebControls.TextBox txt_Lens4;
        protected global::System.Web.UI.WebControls.Label lbl_len5;
        protected global::System.Web.UI.WebControls.TextBox txt_Lens5;
        protected global::System.Web.UI.WebControls.ImageButton ImgBtnOK;
        protected global::System.Web.UI.WebControls.ImageButton ImgBtnCancel;
    }
}
