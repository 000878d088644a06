/*
 * Exposes a page toolbar of image buttons to host pages. Each button is reachable as a property,
 * so the host can show it, hide it, set its tooltip or attach its Click handler. The title label
 * is read and written through FunctionTitleText. Most buttons also have a Boolean property: its
 * getter returns the button's own Enabled state, and its setter assigns Enabled and, for all but
 * Return, swaps the button's ImageUrl to an enabled or disabled picture. No state is kept apart
 * from the child controls, and the control does no work on load, so pages such as SingleMoldInfo
 * drive it entirely.
 */
using System;
using System.Web;
using System.Web.UI;
using System.Web.UI.WebControls;

namespace SelteRia.UserControl
{
    public partial class MasterFunctionControlBarMMS : System.Web.UI.UserControl
    {

        #region Public Property
        /// <summary>
        /// 设定上方名称
        /// </summary>
        public string FunctionTitleText
        {
            get 
            {
                return this.lblFunctionTitle.Text;
            }
            set 
            {
                // Writes straight to the label; SingleMoldInfo sets it twice on its first load,
                // and the later value is the one shown.
                this.lblFunctionTitle.Text = value;
            }
        }
        /// <summary>
        /// Returns the child control itself, so a host can change Visible, ToolTip, ImageUrl or
        /// Click directly; such direct changes skip the picture swap that SaveButtonEnable
        /// performs.
        /// </summary>
        public ImageButton SaveButton
        {
            get
            {
                return this.btnSave;
            }
        }
        public Boolean SaveButtonEnable
        {
            get
            {
                return this.btnSave.Enabled;
            }
            set
            {
                // Enabled is read back after it is assigned, so the picture follows the state the
                // button actually holds: true picks the _Enable picture and false the _Disable
                // one.
                this.btnSave.Enabled = value;
                if (this.btnSave.Enabled)
                    this.btnSave.ImageUrl = "~/Image/Toolbar-Save_Enable.png";
                else
                    this.btnSave.ImageUrl = "~/Image/Toolbar-Save_Disable.png";
            }
        }
        public ImageButton SaveAsButton
        {
            get
            {
                return this.btnSaveAs;
            }
        }
        public Boolean SaveAsButtonEnable
        {
            get
            {
                return this.btnSaveAs.Enabled;
            }
            set
            {
                // Same read-back pattern as SaveButtonEnable, choosing between the version-save
                // pictures.
                this.btnSaveAs.Enabled = value;
                if (this.btnSaveAs.Enabled)
                    this.btnSaveAs.ImageUrl = "~/Image/Toolbar-Save_VersionEnable.png";
                else
                    this.btnSaveAs.ImageUrl = "~/Image/Toolbar-Save_VersionDisable.png";
            }
        }

        public ImageButton PrintButton
        {
            get
            {
                return this.btnPrint;
            }
        }
        public Boolean PrintButtonEnable
        {
            get
            {
                return this.btnPrint.Enabled;
            }
            set
            {
                this.btnPrint.Enabled = value;
                // Print follows the same pattern with its own pair of pictures.
                if (this.btnPrint.Enabled)
                    this.btnPrint.ImageUrl = "~/Image/Toolbar-Print_Enable.png";
                else
                    this.btnPrint.ImageUrl = "~/Image/Toolbar-Print_Disable.png";
            }
        } 

        /// <summary>
        /// Exit, Cancel, Excel and Copy have no Enable property; hosts change Enabled or Visible on
        /// the returned control instead.
        /// </summary>
        public ImageButton ExitButton
        {
            get
            {
                return this.btnExit;
            }
        }
        public ImageButton CancelButton
        {
            get
            {
                return this.btnCancel;
            }
        }

        public ImageButton ExcelButton
        {
            get
            {
                return this.btnExcel;
            }
        }

        public ImageButton HelpButton
        {
            get
            {
                return this.btnHelp;
            }
        }
        public Boolean HelpButtonEnable
        {
            get
            {
                return this.btnHelp.Enabled;
            }
            set
            {
                this.btnHelp.Enabled = value;
                if (this.btnHelp.Enabled)
                    this.btnHelp.ImageUrl = "../Image/Toolbar-Help_Enable.png";
                else
                    this.btnHelp.ImageUrl = "../Image/Toolbar-Help_Disable.png";
            }
        }

        public ImageButton QueryButton
        {
            get
            {
                return this.btnQuery;
            }
        }
        /// <summary>
        /// This property and the Add, OK, Enable, Edit, Disable and Delete Enable properties carry
        /// a btn prefix, unlike SaveButtonEnable, SaveAsButtonEnable, PrintButtonEnable and
        /// HelpButtonEnable, so hosts must use these exact names.
        /// </summary>
        public Boolean btnQueryButtonEnable
        {
            get
            {
                return this.btnQuery.Enabled;
            }
            set
            {
                this.btnQuery.Enabled = value;
                if (this.btnQuery.Enabled)
                    this.btnQuery.ImageUrl = "../Images/Toolbar-Query_Enable.png";
                else
                    this.btnQuery.ImageUrl = "../Image/Toolbar-Query_Disable.png";
            }
        }
        /// <summary>
        /// SingleMoldInfo turns this button off by setting Enabled and ImageUrl on the returned
        /// control rather than going through btnAddButtonEnable.
        /// </summary>
        public ImageButton AddButton
        {
            get
            {
                return this.btnAdd;
            }
        }
        public Boolean btnAddButtonEnable
        {
            get
            {
                return this.btnAdd.Enabled;
            }
            set
            {
                this.btnAdd.Enabled = value;
                if (this.btnAdd.Enabled)
                    this.btnAdd.ImageUrl = "../Images/Toolbar-Add_Enable.png";
                else
                    this.btnAdd.ImageUrl = "../Image/Toolbar-Add_Disable.png";
            }
        }
        public ImageButton OKButton
        {
            get
            {
                return this.btnOK;
            }
        }
        public Boolean btnOKButtonEnable
        {
            get
            {
                return this.btnOK.Enabled;
            }
            set
            {
                this.btnOK.Enabled = value;
                if (this.btnOK.Enabled)
                    this.btnOK.ImageUrl = "../Images/Toolbar-Excute_Enable.png";
                else
                    this.btnOK.ImageUrl = "../Image/Toolbar-Excute_Disable.png";
            }
        }

        public ImageButton EnableButton
        {
            get
            {
                return this.btnEnable;
            }
        }
        public Boolean btnEnableButtonEnable
        {
            get
            {
                return this.btnEnable.Enabled;
            }
            set
            {
                this.btnEnable.Enabled = value;
                if (this.btnEnable.Enabled)
                    this.btnEnable.ImageUrl = "../Images/Toolbar-Dispatch_Enable.png";
                else
                    this.btnEnable.ImageUrl = "../Image/Toolbar-Dispatch_Disable.png";
            }
        }
        public ImageButton EditButton
        {
            get
            {
                return this.btnEdit;
            }
        }
        public Boolean btnEditButtonEnable
        {
            get
            {
                return this.btnEdit.Enabled;
            }
            set
            {
                this.btnEdit.Enabled = value;
                if (this.btnEdit.Enabled)
                    this.btnEdit.ImageUrl = "../Images/Toolbar-Edit_Enable.png";
                else
                    this.btnEdit.ImageUrl = "../Image/Toolbar-Edit_Disable.png";
            }

        }
        public ImageButton CopyButton
        {
            get
            {
                return this.btnCopy;
            }
        }
        public ImageButton ReturnButton
        {
            get
            {
                return this.btnReturn;
            }
        }
        /// <summary>
        /// Only toggles Enabled and leaves ImageUrl alone, unlike the other Enable properties, so a
        /// host that wants a different picture must set it itself, as SingleMoldInfo does in
        /// EditButton_Click.
        /// </summary>
        public Boolean ReturnButtonEnable
        {
            get
            {
                return this.btnReturn.Enabled;
            }
            set
            {
                this.btnReturn.Enabled = value; 
            }
        }

        public ImageButton DisableButton
        {
            get
            {
                return this.btnDisable;
            }
        }
        public Boolean btnDisableButtonEnable
        {
            get
            {
                return this.btnDisable.Enabled;
            }
            set
            {
                this.btnDisable.Enabled = value;
                if (this.btnDisable.Enabled)
                    this.btnDisable.ImageUrl = "../Images/Toolbar-Disable_Enable.png";
                else
                    this.btnDisable.ImageUrl = "../Image/Toolbar-Disable_Disable.png";
            }
        }

        public ImageButton DeleteButton
        {
            get
            {
                return this.btnDelete;
            }
        }
        public Boolean btnDeleteButtonEnable
        {
            get
            {
                return this.btnDelete.Enabled;
            }
            set
            {
                this.btnDelete.Enabled = value;
                if (this.btnDelete.Enabled)
                    this.btnDelete.ImageUrl = "../Images/Toolbar-Del_Enable.png";
                else
                    this.btnDelete.ImageUrl = "../Image/Toolbar-Del_Disable.png";
            }
        }
        #endregion

        /// <summary>
        /// Empty: the host page sets the title, visibility and enabled states through the
        /// properties above.
        /// </summary>
        protected void Page_Load(object sender, EventArgs e)
        {
            
        }
       
    }
}
