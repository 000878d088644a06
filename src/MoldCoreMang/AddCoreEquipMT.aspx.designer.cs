namespace MMS.MoldCoreMang
{
    public partial class AddCoreEquipMT
    {
        protected global::System.Web.UI.HtmlControls.HtmlForm form1;
        protected global::System.Web.UI.WebControls.Label Label11;
        protected global::System.Web.UI.WebControls.Label lbEqpNo;
        protected global::System.Web.UI.WebControls.DropDownList ddlEqpNo;
        protected global::System.Web.UI.WebControls.Label lbEqpName;
        protected global::System.Web.UI.WebControls.TextBox txtEqpName;
        protected global::System.Web.UI.WebControls.Label lblEqpType;
        protected global::System.Web.UI.WebControls.TextBox txtEqpType;
        protected global::System.Web.UI.WebControls.Label lblEqpManufacturer;
        protected global::System.Web.UI.WebControls.TextBox txtEqpManufacturer;
        protected global::System.Web.UI.WebControls.Label lblEqpModel;
        protected global::System.Web.UI.WebControls.TextBox txtEqpModel;
        protected global::System.Web.UI.WebControls.Label lblKnifeNum;
        protected global::System.Web.UI.WebControls.DropDownList ddlKnifeNum;
        protected global::System.Web.UI.HtmlControls.HtmlGenericControl divKnifeNo1;
        protected global::System.Web.UI.WebControls.Label lblKnifeNo1;
        protected global::System.Web.UI.WebControls.DropDownList ddlKnifeNo1;
        protected global::System.Web.UI.HtmlControls.HtmlGenericControl divKnifeNo2;
        protected global::System.Web.UI.WebControls.Label lblKnifeNo2;
        protected global::System.Web.UI.WebControls.DropDownList ddlKnifeNo2;
        protected global::System.Web.UI.WebControls.Label lblUserNo;
        protected global::System.Web.UI.WebControls.TextBox txtUserNo;
        protected global::System.Web.UI.WebControls.Label lblDate;
        protected global::System.Web.UI.WebControls.TextBox txtDate;
        protected global::System.Web.UI.WebControls.Button btnSave;
        protected global::System.Web.UI.WebControls.Button btnExit;
    }
}
