// Stand-in for the sign-in and menu web service the site calls (the web reference MMS.GSEO.CommonMenuService,
// a server that is not here). It answers
// from CommonMenuService.xml, kept next to this assembly: the users with their passwords and names, and the
// menu rows of each system.
using System;
using System.Data;
using System.IO;

namespace MMS.GSEO
{
    /// <summary>Language of the message LoginAuthority returns.</summary>
    public enum MsgLan { ZH }

    /// <summary>Why a sign-in was refused.</summary>
    public class ErrMsg
    {
        public string MsgZH = "";
    }

    public class CommonMenuService
    {
        private static DataSet data;

        /// <summary>USER and MENU tables of the data file beside this assembly, read once.</summary>
        private static DataSet Data
        {
            get
            {
                if (data == null)
                {
                    // CodeBase is the original place of the assembly, also when ASP.NET runs a shadow copy.
                    string dir = Path.GetDirectoryName(new Uri(typeof(CommonMenuService).Assembly.CodeBase).LocalPath);
                    DataSet ds = new DataSet();
                    ds.ReadXml(Path.Combine(dir, "CommonMenuService.xml"));
                    data = ds;
                }
                return data;
            }
        }

        private static DataRow FindUser(string userId)
        {
            DataRow[] rows = Data.Tables["USER"].Select("USER_ID='" + (userId ?? "").Replace("'", "''") + "'");
            return rows.Length > 0 ? rows[0] : null;
        }

        /// <summary>True when the user exists and the password is his; otherwise the reason is put in errMsg.</summary>
        public bool LoginAuthority(string sysId, string userId, string password, ref ErrMsg errMsg, MsgLan lan)
        {
            if (errMsg == null) errMsg = new ErrMsg();
            DataRow user = FindUser(userId);
            if (user == null)
            {
                errMsg.MsgZH = "用户不存在";
                return false;
            }
            if (user["PASSWORD"].ToString() != password)
            {
                errMsg.MsgZH = "密码错误";
                return false;
            }
            errMsg.MsgZH = "";
            return true;
        }

        /// <summary>The menu rows (MENU_ID, MENU_PID, MENU_NM, MENU_URL) of the system for a known user; null otherwise.</summary>
        public DataTable GetAuthorityMenuList(string sysId, string userId, ref string msgId)
        {
            if (FindUser(userId) == null)
            {
                msgId = "用户不存在";
                return null;
            }
            DataView view = new DataView(Data.Tables["MENU"], "SYS_ID='" + (sysId ?? "").Replace("'", "''") + "'", "", DataViewRowState.CurrentRows);
            return view.ToTable("MENU", false, "MENU_ID", "MENU_PID", "MENU_NM", "MENU_URL");
        }

        /// <summary>The user's name and id, comma-separated; empty for an unknown user.</summary>
        public string GetUserInfo(string userId, ref string msgId)
        {
            DataRow user = FindUser(userId);
            if (user == null)
            {
                msgId = "用户不存在";
                return "";
            }
            return user["USER_NM"] + "," + user["USER_ID"];
        }
    }
}
