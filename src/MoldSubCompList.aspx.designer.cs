namespace MMS
{
    public partial class MoldSubCompList
    {
        protected global::System.Web.UI.HtmlControls.HtmlHead Head1;

        protected global::System.Web.UI.HtmlControls.HtmlForm form1;

        protected global::AjaxControlToolkit.ToolkitScriptManager toolkitScriptManager1;

        protected global::System.Web.UI.WebControls.DropDownList DropDownList2;

        protected global::System.Web.UI.WebControls.DropDownList DropDownList3;

        protected global::System.Web.UI.WebControls.DropDownList DropDownList4;

        protected global::System.Web.UI.WebControls.Label lblMaintainUser;

        protected global::System.Web.UI.WebControls.DropDownList ddlStationName0;

        protected global::System.Web.UI.WebControls.DropDownList DropDownList1;

        protected global::System.Web.UI.WebControls.Label lblDateStart;

        protected global::System.Web.UI.WebControls.TextBox txtDate;

        protected global::System.Web.UI.WebControls.Label lblDateEnd;

        protected global::System.Web.UI.WebControls.TextBox txtDateEnd;

        protected global::System.Web.UI.WebControls.ImageButton btnQuery;

        protected global::System.Web.UI.UpdatePanel UpdatePanel2;

        protected global::SelteRia.UserControl.MasterFunctionControlBarMMS MasterFunctionControlBarMMS;

        protected global::System.Web.UI.WebControls.Panel pnlGVDate;

        protected global::System.Web.UI.WebControls.GridView gvData;

        protected global::System.Web.UI.WebControls.HiddenField hf;

        protected global::System.Web.UI.WebControls.GridView GridView1;
    }
}
