/*
 * A paging bar user control that drives a GridView found on the host page by ID, in one of two
 * modes: a list object paged through reflection, or a DataTable page supplied by the host. Each
 * BindUI overload stores the grid ID in session, fills the page dropdown with numbers, binds the
 * grid, and then enables or disables the first, previous, next and last buttons through
 * ResetComponents. Session keys combine the page's type name and this control's ID, so each
 * control instance keeps its own grid ID, list and table across postbacks. In list mode,
 * navigation calls the list's MovePage method with the zero-based index and rebinds. In DataTable
 * mode, the control only raises onDataTableMovePaged and leaves reloading to the host.
 */
using System;
using System.Web;
using System.Web.UI;
using System.Web.UI.WebControls;
using System.Reflection;

namespace SelteRia.UserControl
{
    public partial class GridPagingControl : System.Web.UI.UserControl
    {
        #region Business Logic Member Variables

        private const BindingFlags oneLevelFlags = BindingFlags.Public;
        private System.Data.DataTable _dataTable = null;
        /// <summary>
        /// Can be any object. The code reaches its MovePage(int) method, and its Clear() method
        /// when clearing is on, through reflection, which finds public methods only.
        /// </summary>
        private object _objectList = null;
        /// <summary>
        /// Set to true by the DataTable overload and the five-argument list overload. The
        /// three-argument list overload leaves it at its default of false for a new control
        /// instance.
        /// </summary>
        private bool _clearSessionData; //For DataTable 版的排序，防止翻到下一頁的時候，資料Truncate, 設定為true強制clear。

        #endregion Business Logic Member Variables

        #region User Interface Properties

        public int PageSize
        {
            get
            {
                // Convert.ToInt32 parses the selected item value, so every page-size item in the
                // dropdown must carry an integer value.
                return Convert.ToInt32(ddlPageSize.SelectedValue);
            }
            set
            {
                ddlPageSize.SelectedValue = value.ToString();
            }
        }

        /// <summary>
        /// Picks one of the three per-instance session keys that GetSessionName builds.
        /// </summary>
        private enum SessionName
        {
            BindingObjectList,
            BindingGridView,
            BindingDataTable
        }

        #endregion User Interface Properties

        #region User Interface Member Events

        protected void Page_Load(object sender, EventArgs e)
        {
        }

        /// <summary>
        /// 處理按鈕可使用性
        /// </summary>
        public void ResetComponents()
        {
            ////首尾按鍵的處理
            int selectedIndex = this.dpdnPagaIndex.SelectedIndex;
            // lblCurrentPageValue holds the total page count as written by BindUI, not the current
            // page. Convert.ToInt32 accepts the trailing space left by the "{0} " format.
            int totalPageCount = Convert.ToInt32(lblCurrentPageValue.Text);
            // With zero pages all four buttons are disabled and given their disabled images, and
            // the method returns before the index checks.
            if (totalPageCount == 0)
            {
                this.btnMoveFirst.Enabled  = false;
                this.btnMovePrevious.Enabled = false;
                this.btnMoveNext.Enabled     = false;
                this.btnMoveLast.Enabled    = false;

                this.btnMoveFirst.ImageUrl    = "../images/button-top-01-disabled.png";
                this.btnMovePrevious.ImageUrl = "../images/button-previous-01-disabled.png";
                this.btnMoveNext.ImageUrl     = "../images/button-next-01-disabled.png";
                this.btnMoveLast.ImageUrl     = "../images/button-down-01-disabled.png";
                return;
            }

            // Index 0 is the first page, so the first and previous buttons are switched off there.
            if (selectedIndex == 0)
            {
                this.btnMoveFirst.Enabled  = false;
                this.btnMoveFirst.ImageUrl = "../images/button-top-01-disabled.png";
                this.btnMovePrevious.Enabled  = false;
                this.btnMovePrevious.ImageUrl = "../images/button-previous-01-disabled.png";
            }
            else
            {
                this.btnMoveFirst.Enabled  = true;
                this.btnMoveFirst.ImageUrl = "../images/button-top-01.png";
                this.btnMovePrevious.Enabled  = true;
                this.btnMovePrevious.ImageUrl = "../images/button-previous-01.png";
            }

            // For example, with 5 pages index 4 disables next and last, while index 2 enables all
            // four buttons. With 1 page, index 0 matches both checks and all four are disabled.
            if (selectedIndex == (totalPageCount - 1))
            {
                this.btnMoveNext.Enabled  = false;
                this.btnMoveNext.ImageUrl = "../images/button-next-01-disabled.png";
                this.btnMoveLast.Enabled  = false;
                this.btnMoveLast.ImageUrl = "../images/button-down-01-disabled.png";
            }
            else
            {
                this.btnMoveNext.Enabled  = true;
                this.btnMoveNext.ImageUrl = "../images/button-next-01.png";
                this.btnMoveLast.Enabled  = true;
                this.btnMoveLast.ImageUrl = "../images/button-down-01.png";
            }
        }

        #endregion User Interface Member Events

        /// <summary>
        /// 繫結至GridView，一般的ObjectList
        /// </summary>
        private void BindingGridView()
        {
            // The grid is found with Page.FindControl using the ID that BindUI saved, so the grid
            // must be reachable by that ID directly from the page.
            string gridViewID = Session[GetSessionName(SessionName.BindingGridView)].ToString();
            GridView gridView = (GridView)this.Page.FindControl(gridViewID);
            gridView.DataSource = _objectList;
            // onMovePaged is raised after DataSource is set and before DataBind, so a handler can
            // still change the grid before it binds.
            if (onMovePaged != null)
            {
                onMovePaged(this, new EventArgs());
            }

            try
            {
                gridView.DataBind();
            }
            catch (Exception exp)
            {
                throw exp;
            }

            // When the flag is set, the list's Clear() method is invoked only after DataBind has
            // read the list, and before the list is stored in session.
            if (_clearSessionData)
            {
                _objectList.GetType().GetMethod("Clear").Invoke(_objectList, null);
            }
            // Stored under the per-instance key so that later dropdown and button postbacks can
            // find the list again.
            Session[GetSessionName(SessionName.BindingObjectList)] = _objectList;
        }

        /// <summary>
        /// 繫結至GridView, DataTable版本
        /// </summary>
        /// <param name="dataTable"></param>
        private void BindingGridView(System.Data.DataTable dataTable)
        {
            string gridViewID = Session[GetSessionName(SessionName.BindingGridView)].ToString();

            GridView gridView = (GridView)this.Page.FindControl(gridViewID);
            gridView.DataSource = dataTable;
            // The table goes into session before the event is raised, so handlers and later
            // postbacks can read it back, including through GetDataTable.
            Session[GetSessionName(SessionName.BindingDataTable)] = dataTable;

            if (onMovePaged != null)
            {
                onMovePaged(this, new EventArgs());
            }

            try
            {
                gridView.DataBind();
            }
            catch (Exception exp)
            {
                throw exp;
            }
        }

        /// <summary>
        /// For ObjectList
        /// </summary>
        /// <param name="gridViewID"></param>
        /// <param name="objectlist"></param>
        /// <param name="totalRecordCount"></param>
        public void BindUI(string gridViewID, object objectlist, int totalRecordCount)
        {
            Session[GetSessionName(SessionName.BindingGridView)] = gridViewID;
            _objectList = objectlist;

            dpdnPagaIndex.Items.Clear();
            // The single-page overload adds one page entry '1' and writes 1 as the page count.
            // Index 0 then equals count minus 1, so ResetComponents disables all four buttons.
            dpdnPagaIndex.Items.Add(new ListItem("1"));
            lblCurrentPageValue.Text = "1";
            lbTotalRecordCountValue.Text = string.Format("{0} ", totalRecordCount);
            BindingGridView();

            ResetComponents();
        }

        public void BindUI(string gridViewID, System.Data.DataTable dataTable, int pageIndex, int totalRecordCount,               int totalPageCount)
        {
            Session[GetSessionName(SessionName.BindingGridView)] = gridViewID;
            _dataTable                   = dataTable;
            // BindingGridView(DataTable) never reads this flag.
            _clearSessionData            = true;

            dpdnPagaIndex.Items.Clear();
            // The dropdown labels start at 1, while SelectedIndex is the zero-based page index.
            // For example, totalPageCount 3 gives items 1, 2 and 3, and pageIndex 2 selects '3'.
            for (int i = 1; i <= totalPageCount; i++)
            {
                dpdnPagaIndex.Items.Add(new ListItem(i.ToString()));
            }

            // With no pages nothing is selected (-1). Otherwise pageIndex has to lie between 0 and
            // totalPageCount minus 1, or the DropDownList setter throws.
            if (totalPageCount <= 0)
            {
                dpdnPagaIndex.SelectedIndex = -1;
            }
            else
            {
                dpdnPagaIndex.SelectedIndex = pageIndex;
            }

            lblCurrentPageValue.Text     = string.Format("{0} ", totalPageCount);
            lbTotalRecordCountValue.Text = string.Format("{0} ", totalRecordCount);
            BindingGridView(_dataTable);

            ResetComponents();
        }

        public void BindUI(string gridViewID, object objectlist, int pageIndex, int totalRecordCount, int totalPageCount)
        {
            Session[GetSessionName(SessionName.BindingGridView)] = gridViewID;
            _objectList = objectlist;
            _clearSessionData = true;

            dpdnPagaIndex.Items.Clear();
            for (int i = 1; i <= totalPageCount; i++)
            {
                dpdnPagaIndex.Items.Add(new ListItem(i.ToString()));
            }
            dpdnPagaIndex.SelectedIndex = totalPageCount <= 0 ? -1 : pageIndex;
            lblCurrentPageValue.Text = string.Format("{0} ", totalPageCount);
            lbTotalRecordCountValue.Text = string.Format("{0} ", totalRecordCount);
            BindingGridView();

            ResetComponents();
        }

        public void BindUI(string gridViewID, object objectlist, int pageIndex, int totalRecordCount, int totalPageCount, bool clearSessionData)
        {
            Session[GetSessionName(SessionName.BindingGridView)] = gridViewID;
            _objectList = objectlist;
            // Works like the overload above, except that the caller decides whether the list is
            // cleared after binding.
            _clearSessionData = clearSessionData;

            dpdnPagaIndex.Items.Clear();
            for (int i = 1; i <= totalPageCount; i++)
            {
                dpdnPagaIndex.Items.Add(new ListItem(i.ToString()));
            }
            dpdnPagaIndex.SelectedIndex = totalPageCount <= 0 ? -1 : pageIndex;
            lblCurrentPageValue.Text = string.Format("{0} ", totalPageCount);
            lbTotalRecordCountValue.Text = string.Format("{0} ", totalRecordCount);
            BindingGridView();

            ResetComponents();
        }

        #region Business Logic Query & Event

        /// <summary>
        /// 利用DataTable而不利用DataGrid作為顯示物件
        /// 原理是因為DataSet將使用者想要觀看的紀錄分頁存放
        /// 例如:如果總紀錄為30筆，則使用者每頁呈現3筆，每頁挑選4筆
        /// 則30筆將會被存成4頁，1,2,3,4，使用者必須自行挑選要觀看哪一頁。
        /// 相較於DataGrid，所有的紀錄將會存放至Viewstate中，若總紀錄數量極多
        /// 頁面顯示亦將會變慢!!而且移頁的時候是使用sql中的dbc(in cursor),
        /// 此移頁部分效能較差。
        /// 此用戶控制項主要是為了DataTable的特性與ObjectList的特性，一併在控制項中
        /// 作處理。
        /// </summary>
        /// 
        /// <param name="sender"></param>
        /// <param name="e"></param>
        protected void ddlPageSize_SelectedIndexChanged(object sender, EventArgs e)
        {
            // Acts only in DataTable mode and only when a handler is attached. It restores the
            // table from session, moves to the first page if the dropdown has any entries, and
            // raises onDataTableMovePaged so the host can reload using the new PageSize.
            _dataTable = (System.Data.DataTable)Session[GetSessionName(SessionName.BindingDataTable)];

            if (_dataTable != null && onDataTableMovePaged != null)
            {
                if (dpdnPagaIndex.Items.Count > 0)
                {
                    dpdnPagaIndex.SelectedIndex = 0;
                }

                onDataTableMovePaged(this, new EventArgs());
            }
        }

        protected void dpdnPagaIndex_SelectedIndexChanged(object sender, EventArgs e)
        {
            // Both modes are checked in turn. A stored list is paged and rebound first, and then a
            // stored table raises the host event.
            _objectList = Session[GetSessionName(SessionName.BindingObjectList)];
            if(_objectList != null)
            {
                MovePage();
            }

            _dataTable = (System.Data.DataTable)Session[GetSessionName(SessionName.BindingDataTable)];
            if (_dataTable != null)
            {
                if (onDataTableMovePaged != null)
                {
                    onDataTableMovePaged(this, new EventArgs());
                }
            }
        }

        public object GetDataTable()
        {
            return Session[GetSessionName(SessionName.BindingDataTable)];
        }

        public object GetObjectList()
        {
            return Session[GetSessionName(SessionName.BindingObjectList)];
        }

        /// <summary>
        /// Each key joins the page's runtime type name, this control's ID and a fixed suffix, so
        /// two paging controls with different IDs on one page never share entries.
        /// </summary>
        private string GetSessionName(SessionName name)
        {
            switch (name)
            {
                case SessionName.BindingObjectList:
                    return string.Format("{0}{1}BindingObjectList", this.Page.GetType().Name, this.ID);

                case SessionName.BindingGridView:
                    return string.Format("{0}{1}BindingGridView", this.Page.GetType().Name, this.ID);

                case SessionName.BindingDataTable:
                    return string.Format("{0}{1}BindingDataTable", this.Page.GetType().Name, this.ID);

                default:
                    return string.Empty;
            }
        }

        protected void MoveButton_Click(object sender, ImageClickEventArgs e)
        {
            int selectedIndex    = this.dpdnPagaIndex.SelectedIndex;
            int totalPageCount   = Convert.ToInt32(lblCurrentPageValue.Text);

            ImageButton btndirection = (ImageButton)sender;
            // The direction comes from CommandArgument: 'first', 'previous', 'next' or 'last'. Any
            // other value leaves the index unchanged.
            string direction = btndirection.CommandArgument;

            switch (direction)
            {
                case "first":
                    if (selectedIndex > 0)
                    {
                        selectedIndex = 0;
                    }
                    break;

                case "previous":
                    if (selectedIndex > 0)
                    {
                        selectedIndex--;
                    }
                    break;

                case "next":
                    // For example, with 4 pages, index 3 stays at 3 and index 1 becomes 2.
                    if (selectedIndex < totalPageCount - 1)
                    {
                        selectedIndex++;
                    }
                    break;

                case "last":
                    // 'last' sets the index to the page count minus 1 without any check. For
                    // example, 4 pages gives index 3.
                    selectedIndex = totalPageCount - 1;
                    break;
            }
            this.dpdnPagaIndex.SelectedIndex = selectedIndex;

            _objectList = Session[GetSessionName(SessionName.BindingObjectList)];
            if (_objectList != null)
            {
                MovePage();
            }

            _dataTable = (System.Data.DataTable)Session[GetSessionName(SessionName.BindingDataTable)];
            if (_dataTable != null)
            {
                if (onDataTableMovePaged != null)
                {
                    onDataTableMovePaged(this, new EventArgs());
                }
            }
        }

        private void MovePage()
        {
            // The list is read from session again rather than taken from the field, so a call from
            // Refresh works on a fresh postback.
            _objectList = Session[GetSessionName(SessionName.BindingObjectList)];
            if (_objectList == null)
            {
                throw new Exception("尚未連繫清單物件!");
            }

            int selectedPageIndex = this.dpdnPagaIndex.SelectedIndex;

            // The list object's own MovePage receives the zero-based index taken from the
            // dropdown, and the grid is then rebound with the same object.
            MethodInfo movePageMethod = _objectList.GetType().GetMethod("MovePage");
            object[] nArgs1 = { selectedPageIndex };

            movePageMethod.Invoke(_objectList, nArgs1);
            BindingGridView();

            ResetComponents();
        }

        #endregion Business Logic Query & Event

        /// <summary>
        /// Raised in DataTable mode when the page or the page size changes. The control does not
        /// rebind the grid itself in that case.
        /// </summary>
        public event EventHandler onDataTableMovePaged;

        /// <summary>
        /// Raised on every rebind in either mode, just before DataBind.
        /// </summary>
        public event EventHandler onMovePaged;

        /// <summary>
        /// 重新整理瀏覽
        /// </summary>
        public void Refresh()
        {
            // Pages the stored list again at the current index. It throws if no list is bound,
            // which is the case in DataTable mode.
            this.MovePage();
        }

        #region Business Logic Properties

        public int PageIndex
        {
            get
            {
                // Maps a missing selection (-1) to 0, so callers always get a zero-based index
                // they can use.
                return this.dpdnPagaIndex.SelectedIndex == -1 ? 0 : this.dpdnPagaIndex.SelectedIndex;
            }

            set
            {
                this.dpdnPagaIndex.SelectedIndex = value;
            }
        }

        #endregion Business Logic Properties
    }
}
