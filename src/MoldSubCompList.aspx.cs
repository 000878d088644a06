/*
 * Code-behind for a list page built on Pat.MMSBLL.PageBase. In OnInit it attaches the image
 * buttons of the MasterFunctionControlBarMMS toolbar to its own handlers, before base
 * initialization runs. The add button opens AddCavSubComp.aspx in a modal dialog through a
 * registered startup script, and the page reloads once the dialog closes. Grid data rows get hover
 * colours through client-side attributes. Header sorting works out a direction by comparing the
 * clicked field with the sort field and direction kept in session.
 */
using System;
using System.Data;
using System.Web;
using System.Web.Security;
using System.Web.UI;
using System.Web.UI.WebControls;
using System.Web.UI.WebControls.WebParts;
using System.Web.UI.HtmlControls;


namespace MMS
{
    public partial class MoldSubCompList : Pat.MMSBLL.PageBase
    {
        /// <summary>
        /// Handlers are attached here so they are in place before postback events are raised. The
        /// toolbar buttons raise image-click events, and handlers with plain EventArgs fit
        /// ImageClickEventHandler through delegate parameter contravariance.
        /// </summary>
        protected override void OnInit(EventArgs e)
        {
            try
            {
                this.MasterFunctionControlBarMMS.AddButton.Click += new ImageClickEventHandler(NewCreateButton_Click);          
                this.MasterFunctionControlBarMMS.EditButton.Click += new ImageClickEventHandler(EditButton_Click);
                this.MasterFunctionControlBarMMS.SaveButton.Click += new ImageClickEventHandler(SaveButton_Click);
                this.MasterFunctionControlBarMMS.SaveAsButton.Click += new ImageClickEventHandler(SaveAsButton_Click);
                this.MasterFunctionControlBarMMS.DeleteButton.Click += new ImageClickEventHandler(DeleteButton_Click);
                this.MasterFunctionControlBarMMS.ReturnButton.Click +=new ImageClickEventHandler(ReturnButton_Click);
                base.OnInit(e);
            }
            catch (Exception) { }
        }
         protected void Page_Load(object sender, EventArgs e)
        {

        }
         /// <summary>
         /// Makes five toolbar buttons visible: Add, Edit, Save, SaveAs and Delete. The Return
         /// button's visibility is not touched here.
         /// </summary>
         private void InitControl()
         {
             try
             {
                 this.MasterFunctionControlBarMMS.EditButton.Visible = true;
                 this.MasterFunctionControlBarMMS.SaveButton.Visible = true;
                 this.MasterFunctionControlBarMMS.SaveAsButton.Visible = true;
                 this.MasterFunctionControlBarMMS.DeleteButton.Visible = true;
                 this.MasterFunctionControlBarMMS.AddButton.Visible = true;
             }
             catch (Exception) { }
         }

         /// <summary>
         /// Tags each button with a CallbackArgument attribute. Toolbar buttons get the
         /// 'MasterFunctionControlBarMMS:' prefix followed by their inner button name, while the
         /// query button gets just 'btnQuery'.
         /// </summary>
         private void SetControlsCallbackArgument()
         {

             btnQuery.Attributes.Add("CallbackArgument", "btnQuery");
             this.MasterFunctionControlBarMMS.AddButton.Attributes.Add("CallbackArgument", "MasterFunctionControlBarMMS:btnAdd");
             this.MasterFunctionControlBarMMS.EditButton.Attributes.Add("CallbackArgument", "MasterFunctionControlBarMMS:btnEdit");
             this.MasterFunctionControlBarMMS.SaveButton.Attributes.Add("CallbackArgument", "MasterFunctionControlBarMMS:btnSave");
             this.MasterFunctionControlBarMMS.SaveAsButton.Attributes.Add("CallbackArgument", "MasterFunctionControlBarMMS:btnSaveAs");
             this.MasterFunctionControlBarMMS.DeleteButton.Attributes.Add("CallbackArgument", "MasterFunctionControlBarMMS:btnDelete");
                 this.MasterFunctionControlBarMMS.ReturnButton.Attributes.Add("CallbackArgument", "MasterFunctionControlBarMMS:btnReturn");
        }
        
         private void ReturnButton_Click(object sender, EventArgs e)
         {
         }

        /// <summary>
       /// 用這個,有模態新增頁面
        /// </summary>
        public void NewCreateButton_Click(object sender, EventArgs e)
        {
            string Js = "";
            // showModalDialog blocks until the dialog closes, so window.location.reload runs only
            // afterwards. The current window is passed as the dialog argument.
            Js = "window.showModalDialog('AddCavSubComp.aspx',window,'center=yes;dialogWidth=600px;dialogHeight=400px;');window.location.reload();";

            // The script is registered under the page type and the key 'Query', so only one script
            // with that pair is emitted per request. The true argument makes ASP.NET wrap it in
            // script tags.
            this.Page.ClientScript.RegisterStartupScript(this.Page.GetType(), "Query", Js, true);          
        }
        public void btnAddOneLine_Click(object sender,EventArgs e)
        {
           

        }

         private void AddRepInfo(string rptno, string rptName, int syear, int smonth, int eyear, int emonth)
        {
           
        }

         protected void EditButton_Click(object sender, EventArgs e)
         {
          
         }
         public void SaveButton_Click(object sender, EventArgs e)
         {

         }
         public void SaveAsButton_Click(object sender, EventArgs e)
         {
             
         }
         public void DeleteButton_Click(object sender,EventArgs e)
         {
             
         }

         protected void btnQuery_Click()
         {
        

         }

         protected void gvData_RowCreated(object sender, GridViewRowEventArgs e)
         {
             try
             {
                 DataControlRowType dctype = e.Row.RowType;
                 if (dctype == DataControlRowType.DataRow)
                 {
                     // On hover the row turns '#B7B7B7'. On mouse-out it takes the value of the
                     // global bb, which the hover script sets to '#fff'.
                     e.Row.Attributes.Add("onmouseover",
                     "bb='#fff';aa=this.style.backgroundColor; if(aa='#f7f6f3'){ b='#f7f6f3'}; else if(aa='white'){ b='white'}; ;this.style.backgroundColor='#B7B7B7';"); 
                     e.Row.Attributes.Add("onmouseout", "this.style.backgroundColor=bb;");
                 }
             }
             catch (Exception) { }
         }
         protected void gvData_RowDataBound(object sender, GridViewRowEventArgs e)
         {

         }
         protected void gvData_Sorting(object sender, GridViewSortEventArgs e)
         {
             string sortExpression = e.SortExpression.ToString();
             string sortDirection = "ASC";
             // The default is ASC whenever no sort field is stored in session, or the clicked
             // field differs from the stored one.
             if (Session["SortExpression"] != null)
             {
                 if (sortExpression == Session["SortExpression"].ToString())
                 {
                     // Clicking the same field again flips the direction. For example, stored
                     // 'Name' with 'ASC' gives 'DESC', and stored 'Name' with 'DESC' gives 'ASC'.
                     sortDirection = Session["SortDirection"].ToString() == sortDirection ? "DESC" : "ASC";
                 }
             }
         }
    }
}
