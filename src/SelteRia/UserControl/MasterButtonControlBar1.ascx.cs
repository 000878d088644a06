/*
 * Exposes the buttons of a toolbar user control to host pages. Each button has a read-only
 * property that returns the control itself, so a page can attach Click handlers or set Visible,
 * Text and Enabled on it. Most buttons also have a bool property that reads and writes the
 * button's Enabled directly and holds no state of its own. Exit, Cancel, Excel, Copy and Return
 * have only the button getter.
 */
using System;

namespace SelteRia.UserControl
{
    public partial class MasterButtonControlBar1 : System.Web.UI.UserControl
    {         
        /// <summary>
        /// Returns the reference held in the designer field, so any change a host makes to it
        /// affects the rendered button.
        /// </summary>
        public System.Web.UI.WebControls.Button SaveButton
        {
            get { return this.btnSave; }
        }
        /// <summary>
        /// Shares its state with SaveButton.Enabled, so a value set through either one is seen
        /// through the other.
        /// </summary>
        public bool SaveButtonEnable
        {
            get { return this.btnSave.Enabled; }
            set { this.btnSave.Enabled = value; }
        }
        public System.Web.UI.WebControls.Button PrintButton
        {
            get { return this.btnPrint; }
        }
        public bool PrintButtonEnable
        {
            get { return this.btnPrint.Enabled; }
            set { this.btnPrint.Enabled = value; }
        }
        /// <summary>
        /// Exit has no Enable property, so a host disables it through ExitButton.Enabled.
        /// </summary>
        public System.Web.UI.WebControls.Button ExitButton
        {
            get { return this.btnExit; }
        }
        public System.Web.UI.WebControls.Button CancelButton
        {
            get { return this.btnCancel; }
        }
        public System.Web.UI.WebControls.Button ExcelButton
        {
            get { return this.btnExcel; }
        }
        public System.Web.UI.WebControls.Button HelpButton
        {
            get { return this.btnHelp; }
        }
        public bool HelpButtonEnable
        {
            get { return this.btnHelp.Enabled; }
            set { this.btnHelp.Enabled = value; }
        }      
        public System.Web.UI.WebControls.Button QueryButton
        {
            get { return this.btnQuery; }
        }
        /// <summary>
        /// This toggle has a btn prefix, like the Add, Edit and Delete toggles; the Save, Print,
        /// Help, Reset, Report and ClosePrint toggles do not, so callers must use each name as
        /// declared.
        /// </summary>
        public bool btnQueryButtonEnable
        {
            get { return this.btnQuery.Enabled; }
            set { this.btnQuery.Enabled = value; }
        }
        public System.Web.UI.WebControls.Button AddButton
        {
            get { return this.btnAdd; }
        }
        public bool btnAddButtonEnable
        {
            get { return this.btnAdd.Enabled; }
            set { this.btnAdd.Enabled = value; }
        }
        public System.Web.UI.WebControls.Button EditButton
        {
            get { return this.btnEdit; }
        }
        public bool btnEditButtonEnable
        {
            get { return this.btnEdit.Enabled; }
            set { this.btnEdit.Enabled = value; }
        }
        public System.Web.UI.WebControls.Button CopyButton
        {
            get { return this.btnCopy; }
        }       
        public System.Web.UI.WebControls.Button ReturnButton
        {
            get { return this.btnReturn; }
        }       
        public System.Web.UI.WebControls.Button DeleteButton
        {
            get { return this.btnDelete; }
        }
        public bool btnDeleteButtonEnable
        {
            get { return this.btnDelete.Enabled; }
            set { this.btnDelete.Enabled = value; }
        }
        public System.Web.UI.WebControls.Button ResetButton
        {
            get { return this.btnReset; }
        }
        public bool ResetButtonEnable
        {
            get { return this.btnReset.Enabled; }
            set { this.btnReset.Enabled = value; }
        }
        public System.Web.UI.WebControls.Button ReportButton
        {
            get { return this.btnReport; }
        }
        public bool ReportButtonEnable
        {
            get { return this.btnReport.Enabled; }
            set { this.btnReport.Enabled = value; }
        }
        public System.Web.UI.WebControls.Button ClosePrintButton
        {
            get { return this.btnClosePrint; }
        }
        public bool ClosePrintButtonEnable
        {
            get { return this.btnClosePrint.Enabled; }
            set { this.btnClosePrint.Enabled = value; }
        }
        protected void Page_Load(object sender, EventArgs e)
        {            
        }       
    }
}
