/*
 * Toolbar user control that hands its image buttons to the hosting page, so the page can show or
 * hide them, set tooltips and attach click handlers; the page sets the bar's title through a text
 * property. The save, query, add, execute, edit and delete buttons also have an enable property
 * that swaps the button image between an enabled and a disabled picture, so the look follows the
 * state. The cancel button has an accessor only.
 */
using System;
using System.Web;
using System.Web.Security;
using System.Web.UI;
using System.Web.UI.WebControls;
using System.Web.UI.WebControls.WebParts;
using System.Web.UI.HtmlControls;
namespace SelteRia.UserControl
{
    public partial class AddControlBar : System.Web.UI.UserControl
    {
        protected void Page_Load(object sender, EventArgs e)
        {
            
        }
        #region 外部使用变量
        /// <summary>
        /// 标题文本
        /// </summary>
        public string FunctionTitleText
        {
            // Reads and writes the label's Text directly, so the title is held by the label itself
            // and not in a separate field.
            get
            {
                return lblFunctionTitle.Text;
            }
            set
            {
                lblFunctionTitle.Text = value;
            }
        }

        /// <summary>
        /// 保存按钮
        /// </summary>
        public ImageButton SaveButton
        {
            // Returns the button control itself, so callers can change Visible, ToolTip or Click
            // on it directly.
            get { return btnSave; }
        }
        /// <summary>
        /// 保存按钮的状态
        /// </summary>
        public bool SaveButtonEnable
        {
            get
            {
                return btnSave.Enabled;
            }
            set
            {
                // Enabled is set before the image is chosen, and the branch then reads it back, so
                // the image matches the value just assigned. The "~" path resolves from the
                // application root.
                btnSave.Enabled = value;
                if (btnSave.Enabled)
                    btnSave.ImageUrl = "~/Image/Toolbar-Save_Enable.png";
                else
                    btnSave.ImageUrl = "~/Image/Toolbar-Save_Disable.png";
            }
        }

        /// <summary>
        /// 返回按钮 
        /// </summary>
        public ImageButton CancelButton
        {
            get { return btnCancel; }
        }

        /// <summary>
        /// 查询按钮
        /// </summary>
        public ImageButton QueryButton
        {
            get { return btnQuery; }
        }

        /// <summary>
        /// 查询按钮的状态
        /// </summary>
        public bool btnQueryButtonEnable
        {
            get
            {
                return btnQuery.Enabled;
            }
            set
            {
                // Same pattern as SaveButtonEnable; the "../" image paths are resolved against the
                // URL of the page that hosts the control.
                btnQuery.Enabled = value;
                if (btnQuery.Enabled)
                {
                    btnQuery.ImageUrl = "../Images/Toolbar-Query_Enable.png";
                }
                else
                {
                    btnQuery.ImageUrl = "../Image/Toolbar-Query_Disable.png";
                }
            }
        }

        /// <summary>
        /// 新增按钮
        /// </summary>
        public ImageButton AddButton
        {
            get { return btnAdd; }
        }
        
        /// <summary>
        /// 新增按钮的状态
        /// </summary>
        public bool btnAddButtonEnable
        {
            get
            {
                return btnAdd.Enabled;
            }
            set
            {
                // Setting false greys out the add button image; the button stays visible, because
                // visibility is controlled separately through AddButton.Visible.
                btnAdd.Enabled = value;
                if (btnAdd.Enabled)
                {
                    btnAdd.ImageUrl = "../Images/Toolbar-Add_Enable.png";
                }
                else
                {
                    btnAdd.ImageUrl = "../Image/Toolbar-Add_Disable.png";
                }
            }
        }

        /// <summary>
        /// 执行按钮
        /// </summary>
        public ImageButton OKButton
        {
            get { return btnOK; }
        }

        /// <summary>
        /// 执行按钮的状态
        /// </summary>
        public bool btnOKButtonEnable
        {
            get
            {
                return btnOK.Enabled;
            }
            set
            {
                // Sets both the state and the picture of the execute button together, so the two
                // cannot disagree after a set.
                btnOK.Enabled = value;
                if (btnOK.Enabled)
                {
                    btnOK.ImageUrl = "../Images/Toolbar-Excute_Enable.png";
                }
                else
                {
                    btnOK.ImageUrl = "../Image/Toolbar-Excute_Disable.png";
                }
            }
        }

        /// <summary>
        /// 编辑按钮
        /// </summary>
        public ImageButton EditButton
        {
            get { return btnEdit; }
        }

        /// <summary>
        /// 编辑按钮的状态
        /// </summary>
        public bool btnEditButtonEnable
        {
            get
            {
                return btnEdit.Enabled;
            }
            set
            {
                // Setting Enabled turns off postback clicks for this button, which is separate
                // from hiding it through EditButton.Visible.
                btnEdit.Enabled = value;
                if (btnEdit.Enabled)
                {
                    btnEdit.ImageUrl = "../Images/Toolbar-Edit_Enable.png";
                }
                else
                {
                    btnEdit.ImageUrl = "../Image/Toolbar-Edit_Disable.png";
                }
            }
        }

        /// <summary>
        /// 删除按钮
        /// </summary>
        public ImageButton DeleteButton
        {
            get { return btnDelete; }
        }

        /// <summary>
        /// 删除按钮的状态
        /// </summary>
        public bool btnDeleteButtonEnable
        {
            get
            {
                return btnDelete.Enabled;
            }
            set
            {
                // Same pattern for the delete button; the getter returns btnDelete.Enabled
                // directly, so it reflects changes made through DeleteButton as well.
                btnDelete.Enabled = value;
                if (btnDelete.Enabled)
                {
                    btnDelete.ImageUrl = "../Images/Toolbar-Del_Enable.png";
                }
                else
                {
                    btnDelete.ImageUrl = "../Image/Toolbar-Del_Disable.png";
                }
            }
        }
        #endregion
    }
}
