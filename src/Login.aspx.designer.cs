namespace MMS
{
    public partial class Login
    {
        protected global::System.Web.UI.HtmlControls.HtmlHead Head1;
        protected global::System.Web.UI.HtmlControls.HtmlForm form1;
        protected global::System.Web.UI.WebControls.Localize lblID;
        protected global::System.Web.UI.WebControls.TextBox tbUserID;
        protected global::System.Web.UI.WebControls.Localize lblPwd;
        protected global::System.Web.UI.WebControls.TextBox tbPassword;
        protected global::System.Web.UI.WebControls.RadioButtonList rbtCulture;
        protected global::System.Web.UI.WebControls.Button btnLoginIn;
    }
}
