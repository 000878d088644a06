/*
 * Lists every mold basis record in a grid. On the first load only, Page_Load sets up the shared
 * toolbar and binds the grid from MoldBasisBLL.QueryAllMoldInfo with an added Checked column.
 * Later postbacks keep the grid through view state, since nothing rebinds it. The button, sorting
 * and row-created handlers have empty bodies, and OnInit only calls the base class, so no toolbar
 * clicks are wired.
 */
using System;
using System.Web;
using System.Web.UI;
using System.Web.UI.WebControls;
using System.Data;
using Pat.MMSBLL;
using Pat.MMSModel;

namespace MMS
{
    public class ScrapOneMoldIList : Pat.MMSBLL.PageBase
    {
        protected System.Web.UI.HtmlControls.HtmlHead Head1;
        protected System.Web.UI.HtmlControls.HtmlForm form1;
        protected AjaxControlToolkit.ToolkitScriptManager toolkitScriptManager1;
        protected System.Web.UI.WebControls.DropDownList ddlStationName0;
        protected System.Web.UI.WebControls.DropDownList DropDownList1;
        protected System.Web.UI.WebControls.DropDownList DropDownList2;
        protected System.Web.UI.WebControls.DropDownList DropDownList3;
        protected System.Web.UI.WebControls.Label lblDateStart;
        protected System.Web.UI.WebControls.TextBox txtDate;
        protected System.Web.UI.WebControls.Label lblDateEnd;
        protected System.Web.UI.WebControls.TextBox txtDateEnd;
        protected System.Web.UI.WebControls.ImageButton btnQuery;
        protected System.Web.UI.UpdatePanel UpdatePanel2;
        protected SelteRia.UserControl.MasterFunctionControlBarMMS MasterFunctionControlBarMMS;
        protected System.Web.UI.WebControls.Panel pnlGVDate;
        protected System.Web.UI.WebControls.GridView gvDisMoldList;

        protected void Page_Load(object sender, EventArgs e)
        {
            if (!IsPostBack)
            {
                // An Expires of -1 marks the response as already expired, so the browser fetches
                // the page again instead of reusing a cached copy.
                Response.Expires = -1;
                InitControl();
                BindGvData();
            }
        }
        private void InitControl()
        {
            // Only Excel, Save, Return and Edit are set here. The bar's other buttons keep the
            // visibility the user control gives them.
            this.MasterFunctionControlBarMMS.ExcelButton.Visible = false;
            this.MasterFunctionControlBarMMS.SaveButton.Visible = true;
            this.MasterFunctionControlBarMMS.ReturnButton.Visible = true;
            this.MasterFunctionControlBarMMS.EditButton.Visible = true;
            this.MasterFunctionControlBarMMS.ReturnButton.ToolTip = "撤销";
            this.MasterFunctionControlBarMMS.FunctionTitleText = "模具结构失效清单";
        }
        protected override void OnInit(EventArgs e)
        {
            base.OnInit(e);
        }

        private void BindGvData()
        {
            DataTable dt = new DataTable();
            dt = MoldBasisBLL.QueryAllMoldInfo();
            // The column is created without a type, so it holds strings and the first row stores
            // the text "True". That first row is set only when rows exist. Every other row stays
            // null, and an empty result still binds an empty grid.
            DataColumn dc = new DataColumn("Checked");
            dt.Columns.Add(dc);
            if (dt.Rows.Count > 0)
            {
                dt.Rows[0]["Checked"] = true;
            }
            gvDisMoldList.DataSource = dt;
            gvDisMoldList.DataBind();
        }
       
        protected void Button1_Click(object sender, EventArgs e)
        {

        }
        protected void Button2_Click(object sender, EventArgs e)
        {

        }
        protected void gvData_Sorting(object sender, GridViewSortEventArgs e)
        {

        }
        protected void gvData_RowCreated(object sender, GridViewRowEventArgs e)
        {

        }



    }
}
