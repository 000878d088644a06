using System;
using System.Collections.Generic;
using System.Data;
using System.Globalization;
using System.Web;
using System.Web.UI;

namespace Pat.MMSBLL
{
    /// <summary>
    /// Base of the list and edit pages: paging of a DataTable, the signed-in user and client messages.
    /// </summary>
    public class PageBase : Systex.Common.Common
    {
        public bool IsQuery;
        public int TotalRecordCount;
        public int TotalPageCount;
        /// <summary>The pages keep their DataView sort string (e.g. "ModifyDate DESC") here.</summary>
        public string rowFilter = "";

        /// <summary>Lens count of a mould and the product name of each lens (key "n" or "MoldCode_n").</summary>
        [Serializable]
        public struct ProdNameStruct
        {
            public int ProdNumber;
            public Dictionary<string, string> ProdDic;
        }

        /// <summary>
        /// Sorts the table by sort (a DataView sort such as "MoldCode DESC"), puts its row count in total and
        /// returns the rows of page pageIndex (zero-based) of pageSize rows; null when the table has no rows or
        /// the page lies past its end.
        /// </summary>
        public DataTable QueryLikeCondition(DataTable dt, string sort, int pageIndex, int pageSize, ref int total)
        {
            total = dt == null ? 0 : dt.Rows.Count;
            if (total == 0 || pageSize <= 0 || pageIndex < 0 || pageIndex * pageSize >= total) return null;
            DataView view = dt.DefaultView;
            view.Sort = sort ?? "";
            DataTable page = dt.Clone();
            for (int i = pageIndex * pageSize; i < total && i < (pageIndex + 1) * pageSize; i++)
            {
                page.ImportRow(view[i].Row);
            }
            return page;
        }

        /// <summary>The user id stored by the login page.</summary>
        public string GetLoginUser()
        {
            return Convert.ToString(Session["UserID"]);
        }

        /// <summary>Shows the message in a script alert when the page has loaded.</summary>
        public void WriteClientMessage(Page page, MessageType type, string message)
        {
            page.ClientScript.RegisterStartupScript(typeof(PageBase), "msg:" + message, AlertScript(message), true);
        }

        /// <summary>The same for a partial (UpdatePanel) postback, through the page's ScriptManager.</summary>
        public void WriteClientMessageForAjax(Page page, MessageType type, string message)
        {
            ScriptManager.RegisterStartupScript(page, typeof(PageBase), "msg:" + message, AlertScript(message), true);
        }

        private static string AlertScript(string message)
        {
            return "alert('" + HttpUtility.JavaScriptStringEncode(message) + "');";
        }

        /// <summary>True for a non-negative whole number written in digits only, e.g. "4"; false for "HD", "" or null.</summary>
        public static bool IsNumber(string s)
        {
            int n;
            return int.TryParse(s, NumberStyles.None, CultureInfo.InvariantCulture, out n);
        }

        /// <summary>The part before the last '_' ("M01_3" gives "M01"); "" when there is none.</summary>
        public string CutstringBefore(string s)
        {
            int i = s.LastIndexOf('_');
            return i < 0 ? "" : s.Substring(0, i);
        }

        /// <summary>The part after the last '_' ("M01_3" gives "3"); the whole string when there is none.</summary>
        public string CutstringEnd(string s)
        {
            return s.Substring(s.LastIndexOf('_') + 1);
        }
    }
}
