namespace MMS
{
    public partial class MoldCompMeasItemLink
    {
        protected global::System.Web.UI.HtmlControls.HtmlHead Head1;
        protected global::System.Web.UI.HtmlControls.HtmlForm form1;
        protected global::System.Web.UI.WebControls.DropDownList DropDownList6;
        protected global::System.Web.UI.WebControls.Label lblMaintainUser;
        protected global::System.Web.UI.WebControls.DropDownList DropDownList3;
        protected global::System.Web.UI.WebControls.Label Label14;
        protected global::System.Web.UI.WebControls.DropDownList DropDownList4;
        protected global::System.Web.UI.WebControls.Label lblDateStart;
        protected global::System.Web.UI.WebControls.TextBox txtDate;
        protected global::System.Web.UI.WebControls.Label lblDateEnd;
        protected global::System.Web.UI.WebControls.TextBox txtDateEnd;
        protected global::System.Web.UI.WebControls.ImageButton btnQuery;
        protected global::System.Web.UI.WebControls.Label Label5;
        protected global::System.Web.UI.WebControls.TextBox txtMachine;
        protected global::System.Web.UI.WebControls.Label Label1;
        protected global::System.Web.UI.WebControls.TextBox txtMachine0;
        protected global::System.Web.UI.WebControls.Label Label6;
        protected global::System.Web.UI.WebControls.DropDownList ddlStationName0;
        protected global::System.Web.UI.WebControls.Label Label7;
        protected global::System.Web.UI.WebControls.TextBox txtMachine2;
        protected global::System.Web.UI.WebControls.DropDownList DropDownList2;
        protected global::System.Web.UI.WebControls.DropDownList ddlStationName1;
        protected global::System.Web.UI.WebControls.CheckBox CheckBox1;
        protected global::System.Web.UI.WebControls.CheckBox CheckBox2;
        protected global::System.Web.UI.WebControls.CheckBox C2;
        protected global::System.Web.UI.WebControls.TextBox txtMachine3;
        protected global::System.Web.UI.WebControls.CheckBox C3;
        protected global::System.Web.UI.WebControls.TextBox txtMachine4;
        protected global::System.Web.UI.WebControls.CheckBox C4;
        protected global::System.Web.UI.WebControls.TextBox txtMachine5;
        protected global::System.Web.UI.WebControls.CheckBox C5;
        protected global::System.Web.UI.WebControls.TextBox txtMachine6;
        protected global::System.Web.UI.WebControls.Button Button3;
        protected global::System.Web.UI.WebControls.Button Button4;
    }
}
