namespace MMS
{
    public partial class AddCoreInStation
    {
        protected global::System.Web.UI.HtmlControls.HtmlHead Head1;
        protected global::System.Web.UI.HtmlControls.HtmlForm form1;
        protected global::System.Web.UI.WebControls.TextBox TextBox4;
        protected global::System.Web.UI.WebControls.DropDownList ddpM_ProdMoudle_Name;
        protected global::System.Web.UI.WebControls.DropDownList ddpM_ProdMoudle_CNum;
        protected global::System.Web.UI.WebControls.DropDownList ddpM_ProdMoudle_Num;
        protected global::System.Web.UI.WebControls.DropDownList ddpM_ProdMoudle_Num0;
        protected global::System.Web.UI.WebControls.DropDownList DropDownList1;
        protected global::System.Web.UI.WebControls.TextBox TextBox1;
        protected global::System.Web.UI.WebControls.DropDownList ddpM_ProdMoudle_Sig;
        protected global::System.Web.UI.WebControls.TextBox txtM_ProdMoudle_Std;
        protected global::System.Web.UI.WebControls.TextBox txtM_ProdMoudle_Upp;
        protected global::System.Web.UI.WebControls.DropDownList DropDownList2;
        protected global::System.Web.UI.WebControls.TextBox txtSystime;
        protected global::System.Web.UI.WebControls.Button Button1;
        protected global::System.Web.UI.WebControls.Button btnquitdata;
    }
}
