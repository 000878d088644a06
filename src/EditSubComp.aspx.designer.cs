namespace MMS
{
    public partial class EditSubComp
    {
        protected global::System.Web.UI.HtmlControls.HtmlHead Head1;

        protected global::System.Web.UI.HtmlControls.HtmlForm form1;

        protected global::System.Web.UI.WebControls.TextBox txtMachine2;

        protected global::System.Web.UI.WebControls.TextBox txtMachine;

        protected global::System.Web.UI.WebControls.TextBox txtMachine1;

        protected global::System.Web.UI.WebControls.DropDownList ddlMRouteName;

        protected global::System.Web.UI.WebControls.CheckBox CheckBox1;

        protected global::System.Web.UI.WebControls.TextBox TextBox25;

        protected global::System.Web.UI.WebControls.TextBox TextBox9;

        protected global::System.Web.UI.WebControls.DropDownList DropDownList9;

        protected global::System.Web.UI.WebControls.TextBox TextBox50;

        protected global::System.Web.UI.WebControls.TextBox TextBox10;

        protected global::System.Web.UI.WebControls.DropDownList DropDownList10;

        protected global::System.Web.UI.WebControls.TextBox TextBox51;

        protected global::System.Web.UI.WebControls.TextBox TextBox11;

        protected global::System.Web.UI.WebControls.DropDownList DropDownList11;

        protected global::System.Web.UI.WebControls.TextBox TextBox52;

        protected global::System.Web.UI.WebControls.TextBox TextBox12;

        protected global::System.Web.UI.WebControls.DropDownList DropDownList12;

        protected global::System.Web.UI.WebControls.TextBox TextBox53;

        protected global::System.Web.UI.WebControls.TextBox TextBox13;

        protected global::System.Web.UI.WebControls.DropDownList DropDownList13;

        protected global::System.Web.UI.WebControls.TextBox TextBox54;

        protected global::System.Web.UI.WebControls.TextBox TextBox14;

        protected global::System.Web.UI.WebControls.DropDownList DropDownList14;

        protected global::System.Web.UI.WebControls.TextBox TextBox55;

        protected global::System.Web.UI.WebControls.TextBox TextBox15;

        protected global::System.Web.UI.WebControls.DropDownList DropDownList15;

        protected global::System.Web.UI.WebControls.TextBox TextBox56;

        protected global::System.Web.UI.WebControls.TextBox TextBox16;

        protected global::System.Web.UI.WebControls.DropDownList DropDownList16;

        protected global::System.Web.UI.WebControls.TextBox TextBox57;

        protected global::System.Web.UI.WebControls.CheckBox CheckBox2;

        protected global::System.Web.UI.WebControls.TextBox TextBox26;

        protected global::System.Web.UI.WebControls.TextBox TextBox17;

        protected global::System.Web.UI.WebControls.DropDownList DropDownList17;

        protected global::System.Web.UI.WebControls.TextBox TextBox35;

        protected global::System.Web.UI.WebControls.TextBox TextBox18;

        protected global::System.Web.UI.WebControls.DropDownList DropDownList18;

        protected global::System.Web.UI.WebControls.TextBox TextBox43;

        protected global::System.Web.UI.WebControls.TextBox TextBox19;

        protected global::System.Web.UI.WebControls.DropDownList DropDownList19;

        protected global::System.Web.UI.WebControls.TextBox TextBox44;

        protected global::System.Web.UI.WebControls.TextBox TextBox20;

        protected global::System.Web.UI.WebControls.DropDownList DropDownList20;

        protected global::System.Web.UI.WebControls.TextBox TextBox45;

        protected global::System.Web.UI.WebControls.TextBox TextBox21;

        protected global::System.Web.UI.WebControls.DropDownList DropDownList21;

        protected global::System.Web.UI.WebControls.TextBox TextBox46;

        protected global::System.Web.UI.WebControls.TextBox TextBox22;

        protected global::System.Web.UI.WebControls.DropDownList DropDownList22;

        protected global::System.Web.UI.WebControls.TextBox TextBox47;

        protected global::System.Web.UI.WebControls.TextBox TextBox23;

        protected global::System.Web.UI.WebControls.DropDownList DropDownList23;

        protected global::System.Web.UI.WebControls.TextBox TextBox48;

        protected global::System.Web.UI.WebControls.TextBox TextBox24;

        protected global::System.Web.UI.WebControls.DropDownList DropDownList24;

        protected global::System.Web.UI.WebControls.TextBox TextBox49;

        protected global::System.Web.UI.WebControls.Button Button3;

        protected global::System.Web.UI.WebControls.Button Button4;
    }
}
