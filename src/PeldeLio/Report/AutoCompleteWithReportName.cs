/*
 * Answers auto-complete requests by returning up to count entries of a sorted name list that begin
 * with the typed prefix, ignoring case. The names are kept in an instance field that is filled and
 * sorted case-insensitively only while the field is null. The prefix is then located by binary
 * search, so all matching names form one run starting at the found position.
 */
using System;using System.Collections.Generic;using System.Linq;using System.Web;
using System.Web.UI;using System.Web.UI.WebControls;
using System.Data;using System.Configuration;
using Systex.Common;
using Pat.MMSBLL;
using System.Web.Script.Serialization;
using System.Web.Script.Services;
using System.Collections;
using System.Web.Services;
namespace PeldeLio.Report
{
    /// <summary>
    /// Summary description for AutoCompleteWithReportName
    /// </summary>
    [WebService(Namespace = "http://tempuri.org/")]
    [WebServiceBinding(ConformsTo = WsiProfiles.BasicProfile1_1)]
    [System.ComponentModel.ToolboxItem(false)]
    [System.Web.Script.Services.ScriptService]
    public class AutoCompleteWithReportName : System.Web.Services.WebService
    {
        public string HelloWorld()
        {
            return "Hello World";
        }

        private string[] autoCompleteWordList = null;
        [WebMethod]
        public string[] GetCompletionList(string prefixText, int count, string contextKey)
        {
            //根據程序第0次執行Autocomplete時，將報表名稱存起來
            if (autoCompleteWordList == null)
            {
                DataTable dtAutoCompleteWordList = new DataTable();
                autoCompleteWordList = new string[dtAutoCompleteWordList.Rows.Count];
                int i = 0;
                foreach (DataRow dr in dtAutoCompleteWordList.Rows)
                {
                    autoCompleteWordList[i] = dr["RepName"].ToString();
                    i++;
                }
                Array.Sort(autoCompleteWordList, new CaseInsensitiveComparer());
                    
            }

            //在排序過的報表名稱內用prefixText搜尋
            int index = Array.BinarySearch(autoCompleteWordList, prefixText, new CaseInsensitiveComparer());
            // A negative result is the bitwise complement of the insertion point, so ~index is
            // where the prefix would sort. For example, searching "ab" in [aa, abc, abd, b]
            // returns -2, and ~(-2) is 1, which points at abc.
            if (index < 0)
            {
                index = ~index;
            }
            //利用迴圈檢查這後面幾筆報表名稱，是否是我們需要的(Binarysearch是用比較制的，所以我們
            //從找到的那筆檢查到後面的幾筆看哪幾筆是和prefixText差不多)
            int currentIndex = 0;
            // The loop stops after count entries, at the end of the array, or at the first name
            // that does not start with the prefix, and currentIndex is then the number of matches.
            // A count of zero or less gives an empty array.
            for (currentIndex = 0; ((count > 0) && (currentIndex < count)); currentIndex++)
            {
                //檢查到最後一個
                if ((index + currentIndex) >= (autoCompleteWordList.Length))
                {
                    break;
                }
                //做比對，發現後面的中是否有跟我們prefix差異過大或是沒出現的
                if (!autoCompleteWordList[index + currentIndex].StartsWith(prefixText, StringComparison.CurrentCultureIgnoreCase))
                {
                    break;
                }
            }
            string[] matchResultList = new string[currentIndex];
            if (currentIndex > 0)
            {
                // The matching run is copied out in sorted order, starting at index.
                Array.Copy(autoCompleteWordList, index, matchResultList, 0, currentIndex); 
            }
            return matchResultList;
        }




    }
}
