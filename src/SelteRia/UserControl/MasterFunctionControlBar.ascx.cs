/*
 * A toolbar user control that hands its image buttons to the host page and lets the page switch
 * them on or off. Each XxxEnable setter writes the button's Enabled flag and then picks one of two
 * image paths from that flag, so the picture matches the state. The getters read Enabled straight
 * from the button. Buttons exposed only through their ImageButton properties never get such an
 * image swap here.
 */
using System;
using System.Web;
using System.Web.UI;
using System.Web.UI.WebControls;

namespace SelteRia.UserControl
{
    /// <summary>
    /// Holds no state of its own; everything set through these properties lives on the child
    /// controls, whose Enabled and ImageUrl values are kept in view state across postbacks.
    /// </summary>
    public class MasterFunctionControlBar1 : System.Web.UI.UserControl
    {
        protected Panel panel;
        protected Label lblFunctionTitle;
        protected ImageButton btnQuery;
        protected ImageButton btnAdd;
        protected ImageButton btnOK;
        protected ImageButton btnEdit;
        protected ImageButton btnSave;
        protected ImageButton btnSaveAs;
        protected ImageButton btnExcel;
        protected ImageButton btnDisable;
        protected ImageButton btnEnable;
        protected ImageButton btnDelete;
        protected ImageButton btnPrint;
        protected ImageButton btnExit;
        protected ImageButton btnCopy;
        protected ImageButton btnHelp;
        protected ImageButton btnCancel;
        protected ImageButton btnReturn;

        /// <summary>
        /// Passes straight through to the title label's text.
        /// </summary>
        public string FunctionTitleText
        {
            get { return lblFunctionTitle.Text; }
            set { lblFunctionTitle.Text = value; }
        }
        /// <summary>
        /// Giving out the button itself lets the page hook its Click event, but setting Enabled on
        /// it directly skips the image swap done by SaveButtonEnable.
        /// </summary>
        public ImageButton SaveButton
        {
            get { return btnSave; }
        }

        public Boolean SaveButtonEnable
        {
            get { return btnSave.Enabled; }
            set
            {
                btnSave.Enabled = value;
                // The branch tests the flag just written, so true picks the _Enable image and
                // false the _Disable image.
                if (btnSave.Enabled == true)
                    btnSave.ImageUrl = "~/Image/Toolbar-Save_Enable.png";
                else
                    btnSave.ImageUrl = "~/Image/Toolbar-Save_Disable.png";
            }
        }

        public ImageButton SaveAsButton
        {
            get { return btnSaveAs; }
        }

        public Boolean SaveAsButtonEnable
        {
            get { return btnSaveAs.Enabled; }
            set
            {
                btnSaveAs.Enabled = value;
                // Same swap for Save As, with its own pair of images.
                if (btnSaveAs.Enabled == true)
                    btnSaveAs.ImageUrl = "~/Image/Toolbar-Save_VersionEnable.png";
                else
                    btnSaveAs.ImageUrl = "~/Image/Toolbar-Save_VersionDisable.png";
            }
        }
    
        public ImageButton PrintButton
        {
            get { return btnPrint; }
        }

        public Boolean PrintButtonEnable
        {
            get { return btnPrint.Enabled; }
            set
            {
                btnPrint.Enabled = value;
                // Print follows the same pattern; ~/ paths start from the application root
                // wherever the control is placed.
                if (btnPrint.Enabled == true)
                    btnPrint.ImageUrl = "~/Image/Toolbar-Print_Enable.png";
                else
                    btnPrint.ImageUrl = "~/Image/Toolbar-Print_Disable.png";
            }
        }

        /// <summary>
        /// Exit, Cancel, Excel and Copy have no Enable property, so the page must change their
        /// Enabled and ImageUrl itself.
        /// </summary>
        public ImageButton ExitButton
        {
            get { return btnExit; }
        }

        public ImageButton CancelButton
        {
            get { return btnCancel; }
        }

        public ImageButton ExcelButton
        {
            get { return btnExcel; }
        }

        public ImageButton HelpButton
        {
            get { return btnHelp; }

        }

        public Boolean HelpButtonEnable
        {
            get { return btnHelp.Enabled; }
            set
            {
                btnHelp.Enabled = value;
                // Paths starting with ../ are resolved against this control's own folder when
                // rendered, not against the hosting page's folder.
                if (btnHelp.Enabled == true)
                    btnHelp.ImageUrl = "../Image/Toolbar-Help_Enable.png";
                else
                    btnHelp.ImageUrl = "../Image/Toolbar-Help_Disable.png";
            }
        }
        public ImageButton QueryButton
        {
            get { return btnQuery; }
        }

        public Boolean btnQueryButtonEnable
        {
            get { return btnQuery.Enabled; }
            set
            {
                btnQuery.Enabled = value;
                // Query, Add, OK, Enable, Edit, Disable and Delete all follow the same two-image
                // pattern with ../ paths.
                if (btnQuery.Enabled == true)
                    btnQuery.ImageUrl = "../Images/Toolbar-Query_Enable.png";
                else
                    btnQuery.ImageUrl = "../Image/Toolbar-Query_Disable.png";
            }
        }

        public ImageButton AddButton
        {
            get { return btnAdd; }
        }

        public Boolean btnAddButtonEnable
        {
            get { return btnAdd.Enabled; }
            set
            {
                btnAdd.Enabled = value;
                if (btnAdd.Enabled == true)
                    btnAdd.ImageUrl = "../Images/Toolbar-Add_Enable.png";
                else
                    btnAdd.ImageUrl = "../Image/Toolbar-Add_Disable.png";
            }
        }
        public ImageButton OKButton
        {
            get { return btnOK; }
        }
        public Boolean btnOKButtonEnable
        {
            get { return btnOK.Enabled; }
            set
            {
                btnOK.Enabled = value;
                // For OK the images are the Excute pair, chosen by the same test on the flag just
                // written.
                if (btnOK.Enabled == true)
                    btnOK.ImageUrl = "../Images/Toolbar-Excute_Enable.png";
                else
                    btnOK.ImageUrl = "../Image/Toolbar-Excute_Disable.png";
            }
        }
        public ImageButton EnableButton
        {
            get { return btnEnable; }
        }
        public Boolean btnEnableButtonEnable
        {
            get { return btnEnable.Enabled; }
            set
            {
                btnEnable.Enabled = value;
                if (btnEnable.Enabled == true)
                    btnEnable.ImageUrl = "../Images/Toolbar-Dispatch_Enable.png";
                else
                    btnEnable.ImageUrl = "../Image/Toolbar-Dispatch_Disable.png";
            }
        }
        public ImageButton EditButton
        {
            get { return btnEdit; }
        }
        public Boolean btnEditButtonEnable
        {
            get { return btnEdit.Enabled; }
            set
            {
                btnEdit.Enabled = value;
                // Setting the same value twice does no harm: the flag and the image URL are simply
                // written again.
                if (btnEdit.Enabled == true)
                    btnEdit.ImageUrl = "../Images/Toolbar-Edit_Enable.png";
                else
                    btnEdit.ImageUrl = "../Image/Toolbar-Edit_Disable.png";
            }
        }
        public ImageButton CopyButton
        {
            get { return btnCopy; }
        }
        public ImageButton ReturnButton
        {
            get { return btnReturn; }
        }
        /// <summary>
        /// Only the Enabled flag changes here; the Return button keeps whatever image it already
        /// has in either state.
        /// </summary>
        public Boolean ReturnButtonEnable
        {
            get { return btnReturn.Enabled; }
            set
            {
                btnReturn.Enabled = value;
            }
        }
        public ImageButton DisableButton
        {
            get { return btnDisable; }
        }
        public Boolean btnDisableButtonEnable
        {
            get { return btnDisable.Enabled; }
            set
            {
                btnDisable.Enabled = value;
                // Setting btnDisableButtonEnable to false sets Enabled to false and then, through
                // the else branch, the Toolbar-Disable_Disable image.
                if (btnDisable.Enabled == true)
                    btnDisable.ImageUrl = "../Images/Toolbar-Disable_Enable.png";
                else
                    btnDisable.ImageUrl = "../Image/Toolbar-Disable_Disable.png";
            }
        }
        public ImageButton DeleteButton
        {
            get { return btnDelete; }
        }
        public Boolean btnDeleteButtonEnable
        {
            get { return btnDelete.Enabled; }
            set
            {
                btnDelete.Enabled = value;
                // Delete works the same way: false gives Enabled false and the Del_Disable image,
                // and true gives the Del_Enable one.
                if (btnDelete.Enabled == true)
                    btnDelete.ImageUrl = "../Images/Toolbar-Del_Enable.png";
                else
                    btnDelete.ImageUrl = "../Image/Toolbar-Del_Disable.png";
            }
        }
        /// <summary>
        /// Load does no work of its own; the button states change when the host page sets these
        /// properties.
        /// </summary>
        protected void Page_Load(object sender, EventArgs e)
        {

        }
    }
}
