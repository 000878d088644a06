namespace MMS.BasicInfo {
    
    
    public partial class abtest {
        
        protected global::System.Web.UI.HtmlControls.HtmlForm form1;
        
        protected global::System.Web.UI.WebControls.TextBox txtProduct;
        
        protected global::System.Web.UI.WebControls.Button Button1;
        
        protected global::System.Web.UI.WebControls.GridView gvData;
    }
}
