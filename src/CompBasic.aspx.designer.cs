namespace MMS
{
    public partial class ComponentsListInfo
    {
        protected global::System.Web.UI.HtmlControls.HtmlForm form1;

        protected global::AjaxControlToolkit.ToolkitScriptManager toolkitScriptManager1;

        protected global::System.Web.UI.WebControls.Label Label4;

        protected global::System.Web.UI.WebControls.DropDownList ddlModelNo;

        protected global::System.Web.UI.WebControls.Label Label3;

        protected global::System.Web.UI.WebControls.DropDownList ddlModelVer;

        protected global::System.Web.UI.WebControls.Label Label1;

        protected global::System.Web.UI.WebControls.TextBox TextLaserCode;

        protected global::System.Web.UI.WebControls.Label lblMaintainUser;

        protected global::System.Web.UI.WebControls.DropDownList ddlCompName;

        protected global::System.Web.UI.WebControls.Label Label2;

        protected global::System.Web.UI.WebControls.DropDownList ddlStatus;

        protected global::System.Web.UI.WebControls.ImageButton btnQuery;

        protected global::System.Web.UI.UpdatePanel UpdatePanel2;

        protected global::SelteRia.UserControl.MasterFunctionControlBarMMS MasterFunctionControlBarMMS;

        protected global::System.Web.UI.WebControls.Panel pnlGVDate;

        protected global::System.Web.UI.WebControls.GridView gvCompsList;

        protected global::SelteRia.UserControl.GridPagingControl ucPaging;

        protected global::System.Web.UI.WebControls.HiddenField hf;
    }
}
