namespace MMS
{
    public partial class MoldInfoList
    {
        protected global::System.Web.UI.HtmlControls.HtmlHead Head1;
        protected global::System.Web.UI.HtmlControls.HtmlForm form1;
        protected global::AjaxControlToolkit.ToolkitScriptManager ToolkitScriptManager1;
        protected global::System.Web.UI.UpdatePanel UpdatePanel2;
        protected global::System.Web.UI.WebControls.Label lblProduct;
        protected global::System.Web.UI.WebControls.DropDownList ddlProduct;
        protected global::System.Web.UI.WebControls.Label lblMold;
        protected global::System.Web.UI.WebControls.DropDownList ddlMold;
        protected global::System.Web.UI.WebControls.Label lblFanNo;
        protected global::System.Web.UI.WebControls.DropDownList ddlFanNo;
        protected global::System.Web.UI.WebControls.Label lblStatus;
        protected global::System.Web.UI.WebControls.DropDownList ddlStatus;
        protected global::System.Web.UI.WebControls.ImageButton btnQuery;
        protected global::System.Web.UI.UpdatePanel UpdatePanel1;
        protected global::SelteRia.UserControl.MasterFunctionControlBarMMS MasterFunctionControlBarMMS;
        protected global::System.Web.UI.WebControls.GridView gvMoldList;
        protected global::SelteRia.UserControl.GridPagingControl ucPaging;
    }
}
