namespace MMS {
    
    
    public partial class MaintainEquipDetail {
        
        protected global::System.Web.UI.HtmlControls.HtmlHead Head1;
        
        protected global::System.Web.UI.HtmlControls.HtmlForm form1;
        
        protected global::System.Web.UI.WebControls.TextBox TextBox4;
        
        protected global::System.Web.UI.WebControls.TextBox TextBox5;
        
        protected global::System.Web.UI.WebControls.DropDownList ddpM_ProdMoudle_Name;
        
        protected global::System.Web.UI.WebControls.DropDownList ddpM_ProdMoudle_Name0;
        
        protected global::System.Web.UI.WebControls.TextBox txtDate;
        
        protected global::System.Web.UI.WebControls.TextBox txtDate0;
        
        protected global::System.Web.UI.WebControls.Button Button3;
        
        protected global::System.Web.UI.WebControls.TextBox txtDate1;
        
        protected global::System.Web.UI.WebControls.Button Button4;
        
        protected global::System.Web.UI.WebControls.TextBox txtDate2;
        
        protected global::System.Web.UI.WebControls.TextBox txtDate3;
        
        protected global::System.Web.UI.WebControls.Button Button1;
        
        protected global::System.Web.UI.WebControls.Button btnquitdata;
    }
}
