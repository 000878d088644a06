/*
 * Tests the site's pages end to end through Browser, so the site must be running. Helpers add
 * moulds and components through the same forms a user fills in. Every test names its data with
 * NewId, so tests can share one site database and find their own rows by exact cell text.
 * Machines, which no page adds, are written straight into the site's SQLite file and removed in a
 * finally block. Many steps post a drop-down with __EVENTTARGET set to it, which makes the page
 * fill the next list before the form is sent again.
 */
using System;
using System.IO;
using System.Linq;
using System.Text.RegularExpressions;
using Xunit;

namespace Web.Tests
{
    /// <summary>The pages' jobs, through the running site (see Browser).</summary>
    public class SiteTests
    {
        static int count;
        /// <summary>
        /// The time to the millisecond plus a counter, so two calls within one millisecond still
        /// differ: at 14:03:07.123 with count 4 it yields "T1403071234", which also meets the
        /// six-character model rule.
        /// </summary>
        static string NewId() { return "T" + DateTime.Now.ToString("HHmmssfff") + count++; }

        /// <summary>
        /// Each Browser holds its own cookies, so this starts a new session signed in as the
        /// default admin.
        /// </summary>
        static Browser SignedIn() { var b = new Browser(); b.Login(); return b; }

        static void AddMould(Browser b, string model, string ver)
        {
            b.Get("/BasicInfo/MoldBasic.aspx");
            // Posts the new-mould form with type HD, eight cavities and status 1; the next line
            // requires the page's success message.
            b.Post("rbMoldType", "HD", "txtProduct", model, "txtMold", ver, "txtCaveNum", "8", "ddlStatus", "1", "btnSave", "");
            Assert.Equal("机种模具资料新增成功！", b.Text("lblMsg"));
        }

        static string AddComponent(Browser b, string model, string ver, string side, string status)
        {
            string laser = NewId();
            b.Get("/BasicInfo/AddCavSubComp.aspx");
            // Choosing the model posts back first, so the page fills the version list that the
            // next post picks from.
            b.Post("ddlModelNo", model, "__EVENTTARGET", "ddlModelNo");
            b.Post("ddlModelVer", ver, "ddlMoldSide", side, "TxtLaserCode", laser, "ddlStatus", status,
                "TxtWorker", "王工", "txtManuEquip", "EQ-1", "btnSave", "");
            Assert.Equal("零配件资料新增成功！", b.Text("lblMsg"));
            // The laser code is a fresh NewId, which lets callers find exactly this component's
            // row later.
            return laser;
        }

        /// <summary>The name prefix of the fields of the grid row that shows text (e.g. "gvCompsList$ctl02$").</summary>
        static string RowOf(Browser b, string text)
        {
            // Takes the table row that holds a cell equal to text and returns the prefix of its
            // hfckSelect field name. Single throws unless exactly one row matches, so text must be
            // unique on the page, as laser codes are.
            return Regex.Matches(b.Html, "<tr.*?</tr>", RegexOptions.Singleline).Cast<Match>().Where(m => m.Value.Contains("<td>" + text + "</td>"))
                .Select(m => Regex.Match(m.Value, "name=\"([^\"]+\\$)hfckSelect\"").Groups[1].Value).Single();
        }

        /// <summary>
        /// Counts cells whose whole content is text; text goes into the pattern unescaped, so it
        /// should contain no regex special characters.
        /// </summary>
        static int Rows(Browser b, string text) { return Regex.Matches(b.Html, "<td>" + text + "</td>").Count; }

        /// <summary>Runs a statement on the site's database (src/App_Data/MMS.db3): no page adds machines.</summary>
        static void SiteDb(string sql, params object[] args)
        {
            // Climbs four folders from the test assembly to reach src/App_Data, so this depends on
            // where the build puts the assembly.
            string file = Path.GetFullPath(Path.Combine(Path.GetDirectoryName(typeof(SiteTests).Assembly.Location), "../../../../src/App_Data/MMS.db3"));
            using (var conn = new Mono.Data.Sqlite.SqliteConnection("Data Source=" + file))
            using (var cmd = new Mono.Data.Sqlite.SqliteCommand(sql, conn))
            {
                conn.Open();
                // Arguments bind in order to @p0, @p1 and so on, the names the statements passed
                // in use.
                for (int i = 0; i < args.Length; i++) cmd.Parameters.AddWithValue("@p" + i, args[i]);
                cmd.ExecuteNonQuery();
            }
        }

        /// <summary>Searches the component list of the page for the model, 5 rows a page, and goes to page 2.</summary>
        static void SecondPageOfSearch(Browser b, string page, string model)
        {
            b.Get(page);
            b.Post("ddlModelNo", model, "__EVENTTARGET", "ddlModelNo");
            b.Post("ddlModelVer", "ALL", "btnQuery", "");
            // Browser finds the field by the last part of its name, but the event target must be
            // the full name of the paging control's list.
            b.Post("ddlPageSize", "5", "__EVENTTARGET", "ucPaging$ddlPageSize");
            // With six matching rows and five rows a page, page two should hold just one row.
            b.Post("btnMoveNext", "");
        }

        [Fact]
        public void Login_RefusesAWrongPassword()
        {
            var b = new Browser();
            b.Login("admin", "wrong");
            // A refused sign-in stays on the login page and shows an alert with the message the
            // sign-in service gives for a wrong password.
            Assert.EndsWith("/Login.aspx", b.Url);
            Assert.Contains("alert('密码错误')", b.Html);
        }

        [Fact]
        public void Menu_GreetsTheUser_OpensEveryPage_AndLogsOut()
        {
            var b = SignedIn();
            Assert.EndsWith("/Default.aspx", b.Url);
            // The name comes from the sign-in service's user record for admin.
            Assert.Equal("Welcome 管理员", b.Text("lbl_Welcome"));
            // The menu lists its pages in url attributes, and each of them must render a form for
            // a signed-in user.
            var pages = Regex.Matches(b.Html, "url=\"([^\"]+)\"").Cast<Match>().Select(m => m.Groups[1].Value).ToList();
            Assert.Contains("/BasicInfo/MoldInfoList.aspx", pages);
            foreach (string page in pages) Assert.Contains("<form", b.Get(page));
            b.Get("/Default.aspx");
            // Posting with only an event target runs the logout link's postback handler.
            b.Post("__EVENTTARGET", "Lnk_Btn_Logout");
            Assert.EndsWith("/Login.aspx", b.Url);
            // After logout the default page answers with a script that sends the top window back
            // to the login page.
            Assert.Contains("parent.window.location.href='../Login.aspx'", b.Get("/Default.aspx"));
        }

        [Fact]
        public void MoldBasic_RequiresAModelOfSixCharacters()
        {
            var b = SignedIn();
            b.Get("/BasicInfo/MoldBasic.aspx");
            // An empty model must be refused with the six-character message.
            b.Post("rbMoldType", "HD", "txtProduct", "", "txtMold", "A1", "txtCaveNum", "8", "btnSave", "");
            Assert.Equal("机种必须为6码以上，请确认！", b.Text("lblMsg"));
        }

        [Fact]
        public void MoldBasic_AddsALensMould_WithTheProductNamesOfItsDialog()
        {
            var b = SignedIn();
            string model = NewId();
            b.Get("/BasicInfo/MoldBasic.aspx");
            // The dialog's address carries the product count typed into txtPNum.
            b.Post("txtProduct", model, "txtMold", "L1", "txtCaveNum", "16", "txtPNum", "2", "BtnOpenProductName", "");
            string page = b.Html, url = b.Url, dialog = Regex.Match(page, @"showModalDialog\('([^']+)'").Groups[1].Value;
            Assert.Equal("EditMoldProName.aspx?pno=2", dialog);
            b.Get("/BasicInfo/" + dialog);
            // The dialog is opened in the same Browser, so its post shares the session cookie with
            // the mould page.
            b.Post("txt_Lens1", "镜片甲", "txt_Lens2", "镜片乙", "ImgBtnOK", "");
            Assert.Contains("window.close()", b.Html);
            // Restoring the saved page makes the next Post send the mould form again. The lens
            // names are not in that form, so the save must get them from what the server kept from
            // the dialog post.
            b.Html = page; b.Url = url;
            b.Post("btnSave", "");
            Assert.Equal("机种模具资料新增成功！", b.Text("lblMsg"));
            b.Get("/BasicInfo/abtest.aspx");
            // abtest.aspx lists the saved product names, and each name must appear exactly once.
            b.Post("txtProduct", model, "Button1", "");
            Assert.Equal(1, Rows(b, "镜片甲"));
            Assert.Equal(1, Rows(b, "镜片乙"));
        }

        [Fact]
        public void MoldInfoList_QueriesAModel_AndPagesThroughItsMoulds()
        {
            var b = SignedIn();
            string model = NewId();
            // Six versions of one model, one more than the page size set below.
            for (int i = 1; i <= 6; i++) AddMould(b, model, "V" + i);
            b.Get("/BasicInfo/MoldInfoList.aspx");
            b.Post("ddlProduct", model, "__EVENTTARGET", "ddlProduct");
            b.Post("ddlMold", "ALL", "ddlFanNo", "ALL", "btnQuery", "");
            Assert.Equal(6, Rows(b, model));
            b.Post("ddlPageSize", "5", "__EVENTTARGET", "ucPaging$ddlPageSize");
            Assert.Equal(5, Rows(b, model));
            // Another session opens the list between b's posts; b's next page must still follow
            // b's own query and page size.
            SignedIn().Get("/BasicInfo/MoldInfoList.aspx");
            b.Post("btnMoveNext", "");
            // A single selection checkbox means a single row on page two, and the last assertion
            // expects that row to be V1.
            Assert.Equal(1, Regex.Matches(b.Html, "\\$ckSelect\"").Count);
            Assert.Equal(1, Rows(b, model));
            Assert.Equal("V1", Regex.Match(b.Html, "<td>" + model + "</td><td>(V\\d)</td>").Groups[1].Value);
        }

        [Fact]
        public void SingleMoldInfo_EditsAMouldWithComponentsOnOneSide()
        {
            var b = SignedIn();
            string model = NewId();
            AddMould(b, model, "E1");
            AddComponent(b, model, "E1", "C", "1");
            b.Get("/BasicInfo/abtest.aspx");
            // The mould code is read from the abtest listing as the first cell that matches M
            // followed by digits.
            string code = Regex.Match(b.Post("txtProduct", model, "Button1", ""), "<td>(M\\d+)</td>").Groups[1].Value;
            string page = "/BasicInfo/SingleMoldInfo.aspx?Mno=" + code;
            b.Get(page);
            // Edit is clicked first, and the changed comment is saved in the next post.
            b.Post("btnEdit", "");
            b.Post("Txt_Comment", "改过的备注", "btnSave", "");
            b.Get(page);
            // Reloading the page shows that the comment was stored and not just echoed back.
            Assert.Equal("改过的备注", b.Text("Txt_Comment"));
        }

        [Fact]
        public void SingleMoldInfo_AddsAMouldFromTheNewButtonOfMoldInfoList()
        {
            var b = SignedIn();
            string model = NewId();
            b.Get("/BasicInfo/MoldInfoList.aspx");
            b.Post("btnAdd", "");
            // The add button moves to the single-mould page with no code in its address, and the
            // next post adds a new mould there.
            Assert.EndsWith("/BasicInfo/SingleMoldInfo.aspx", b.Url);
            Assert.Contains("<option value=\"3\">维修中</option>", b.Html);
            // Status 3 lets the list query below, which filters on status 3, find this mould.
            b.Post("rbMoldType", "HD", "txtModelNo", model, "txtMoldVer", "N1", "ddlStatus", "3", "btnSave", "");
            Assert.Contains("alert('新增成功');", b.Html);
            b.Get("/BasicInfo/MoldInfoList.aspx");
            b.Post("ddlProduct", model, "__EVENTTARGET", "ddlProduct");
            b.Post("ddlMold", "ALL", "ddlFanNo", "ALL", "ddlStatus", "3", "btnQuery", "");
            Assert.Equal(1, Rows(b, model));
        }

        [Fact]
        public void MoldBasic_SavesTheStatusOfAQueriedMould()
        {
            var b = SignedIn();
            string model = NewId();
            AddMould(b, model, "Q1");
            b.Get("/BasicInfo/MoldBasic.aspx");
            // The model, version and type lists post back in turn, each filling the next, before
            // the query loads the mould.
            b.Post("ddlProduct", model, "__EVENTTARGET", "ddlProduct");
            b.Post("ddlMold", "Q1", "__EVENTTARGET", "ddlMold");
            b.Post("ddlFanNo", "HD", "btnQuery", "");
            // Only the status changes; the list query afterwards filters on status 3 to show that
            // the change was saved.
            b.Post("ddlStatus", "3", "btnSave", "");
            Assert.Equal("资料更新成功", b.Text("lblMsg"));
            b.Get("/BasicInfo/MoldInfoList.aspx");
            b.Post("ddlProduct", model, "__EVENTTARGET", "ddlProduct");
            b.Post("ddlMold", "ALL", "ddlFanNo", "ALL", "ddlStatus", "3", "btnQuery", "");
            Assert.Equal(1, Rows(b, model));
        }

        [Fact]
        public void CompBasic_AndScrapMoldInfoList_KeepTheSearchOnTheNextPage()
        {
            var b = SignedIn();
            string model = NewId();
            AddMould(b, model, "P1");
            // Six components, so page two of five rows holds one.
            for (int i = 0; i < 6; i++) AddComponent(b, model, "P1", "C", "1");
            foreach (string page in new[] { "/BasicInfo/CompBasic.aspx", "/BasicInfo/ScrapMoldInfoList.aspx" })
            {
                SecondPageOfSearch(b, page, model);
                // Both pages must keep the model search through the page-size and next-page posts,
                // or page two would show other components.
                Assert.Equal(1, Regex.Matches(b.Html, "hfckSelect\"").Count);
                Assert.Equal(1, Rows(b, model));
            }
        }

        [Fact]
        public void CompBasic_DeletesAComponentAddedThroughTheDialogOfMoldSubCompList()
        {
            var b = SignedIn();
            string model = NewId();
            AddMould(b, model, "C1");
            b.Get("/BasicInfo/MoldSubCompList.aspx");
            // The add button answers with a script that opens AddCavSubComp.aspx as a modal dialog
            // and reloads the list once it closes; the test then uses that page directly.
            Assert.Contains("window.showModalDialog('AddCavSubComp.aspx',window,'center=yes;dialogWidth=600px;dialogHeight=400px;');window.location.reload();", b.Post("btnAdd", ""));
            string laser = AddComponent(b, model, "C1", "C", "1");
            b.Get("/BasicInfo/AddCavSubComp.aspx");
            // Clearing the manufacturing date and choosing a component name with a postback gives
            // a second component, on side F and with its own laser code.
            b.Post("txtManuDate", "", "ddlCompName", "顶针", "__EVENTTARGET", "ddlCompName");
            b.Post("ddlMoldSide", "F", "TxtLaserCode", NewId(), "btnSave", "");
            Assert.Equal("零配件资料新增成功！", b.Text("lblMsg"));
            b.Get("/BasicInfo/CompBasic.aspx");
            b.Post("TextLaserCode", laser, "btnQuery", "");
            // The row prefix plus ckSelect ticks that row's checkbox in the same post as the
            // delete.
            b.Post(RowOf(b, laser) + "ckSelect", "on", "btnDelete", "");
            Assert.Contains("删除成功", b.Html);
            Assert.Equal(0, Rows(b, laser));
        }

        [Fact]
        public void CompBasic_DeletesTheCheckedSpareComponent_ButNotTheCheckedOneInUse()
        {
            var b = SignedIn();
            string model = NewId();
            AddMould(b, model, "D1");
            AddComponent(b, model, "D1", "C", "1");
            // Status 2 is the in-use code that DeleteCompData refuses to delete.
            string inUse = AddComponent(b, model, "D1", "F", "2");
            string spare = AddComponent(b, model, "D1", "C", "1");
            b.Get("/BasicInfo/CompBasic.aspx");
            b.Post("ddlModelNo", model, "__EVENTTARGET", "ddlModelNo");
            b.Post("ddlModelVer", "ALL", "btnQuery", "");
            // Both rows are ticked in one delete; the page reports the refusal, yet the spare is
            // still removed.
            b.Post(RowOf(b, spare) + "ckSelect", "on", RowOf(b, inUse) + "ckSelect", "on", "btnDelete", "");
            Assert.Contains("零配件状态使用中则不可删除", b.Html);
            Assert.Equal(0, Rows(b, spare));
            Assert.Equal(1, Rows(b, inUse));
        }

        [Fact]
        public void ScrapMoldInfoList_ScrapsAComponent_ButNotOneInUse()
        {
            var b = SignedIn();
            string model = NewId();
            AddMould(b, model, "S1");
            string inUse = AddComponent(b, model, "S1", "C", "2");
            string spare = AddComponent(b, model, "S1", "F", "1");
            b.Get("/BasicInfo/ScrapMoldInfoList.aspx");
            b.Post("ddlModelNo", model, "__EVENTTARGET", "ddlModelNo");
            b.Post("ddlModelVer", "ALL", "btnQuery", "");
            // Scrapping an in-use component is refused with a message, and the row stays listed.
            b.Post(RowOf(b, inUse) + "ckSelect", "on", "btnDisable", "");
            Assert.Contains("零配件状态使用中则不可失效", b.Html);
            Assert.Equal(1, Rows(b, inUse));
            b.Post(RowOf(b, spare) + "ckSelect", "on", "btnDisable", "");
            // A scrapped component no longer shows in the list.
            Assert.Equal(0, Rows(b, spare));
        }

        [Fact]
        public void CoreEquipMT_ListsTheMachines_PageByPage()
        {
            // The leading 0 and a NewId make the six property ids unique to this run; they end in
            // 1 to 6.
            string id = "0" + NewId();
            for (int i = 1; i <= 6; i++) SiteDb("INSERT INTO MMS_EQUIP (PropertyID, EqpName) VALUES (@p0, @p1)", id + i, "机台" + i);
            // The finally block deletes every row with the id prefix, so a failed assertion leaves
            // no machines behind.
            try
            {
                var b = SignedIn();
                b.Get("/MoldCoreMang/CoreEquipMT.aspx");
                // With the default page size the sixth machine appears on the first page.
                Assert.Equal(1, Rows(b, id + "6"));
                b.Post("ddlPageSize", "5", "__EVENTTARGET", "ucPaging$ddlPageSize");
                b.Post("btnMoveNext", "");
                // The assertions expect these six machines to be the first rows of the list, so
                // with five rows a page only the sixth one reaches page two.
                Assert.Equal(1, Rows(b, id + "6"));
                Assert.Equal(0, Rows(b, id + "5"));
            }
            finally { SiteDb("DELETE FROM MMS_EQUIP WHERE PropertyID LIKE @p0", id + "%"); }
        }

        [Fact]
        public void CoreEquipMT_AddOpensTheEquipmentDialog_WhichFillsAPickedMachine()
        {
            string id = "0" + NewId();
            SiteDb("INSERT INTO MMS_EQUIP (PropertyID, EqpName, Manufacturer, Model) VALUES (@p0, '研磨机', '甲厂', 'G-2')", id);
            try
            {
                var b = SignedIn();
                b.Get("/MoldCoreMang/CoreEquipMT.aspx");
                Assert.Contains("window.showModalDialog('AddCoreEquipMT.aspx'", b.Post("btnAdd", ""));
                b.Get("/MoldCoreMang/AddCoreEquipMT.aspx");
                // The dialog fills the date field with today's date.
                Assert.Equal(DateTime.Now.ToString("yyyy-MM-dd"), b.Text("txtDate"));
                b.Post("ddlEqpNo", id, "__EVENTTARGET", "ddlEqpNo");
                // Picking a machine posts back and fills its name, maker and model from the row
                // inserted above.
                Assert.Equal(new[] { "研磨机", "甲厂", "G-2" }, new[] { b.Text("txtEqpName"), b.Text("txtEqpManufacturer"), b.Text("txtEqpModel") });
                b.Post("ddlKnifeNum", "2", "__EVENTTARGET", "ddlKnifeNum");
                // Choosing two knives adds a second knife list.
                Assert.Contains("ddlKnifeNo2", b.Html);
            }
            finally { SiteDb("DELETE FROM MMS_EQUIP WHERE PropertyID = @p0", id); }
        }

        [Fact]
        public void ScrapMoldStruct_OpensTheSubComponentDialog()
        {
            var b = SignedIn();
            b.Get("/BasicInfo/ScrapMoldStruct.aspx");
            // The pattern matches the page's script exactly, including the spaces around the
            // quoted address.
            string url = Regex.Match(b.Post("Button7", ""), @"showModalDialog\( ' (\S+) '").Groups[1].Value;
            Assert.Equal("/basicInfo/AddSubComp.aspx", url);
            Assert.Contains("<form", b.Get(url));
        }

        [Fact]
        public void Account_RegistersAUser_WhoThenLogsIn()
        {
            var b = new Browser();
            string user = "u" + NewId();
            b.Get("/Account/Register.aspx");
            // StepNextButtonButton is the wizard's create button; a successful registration signs
            // the new user in and leaves the forms-authentication cookie.
            b.Post("UserName", user, "Email", user + "@example.com", "Password", "secret1", "ConfirmPassword", "secret1", "StepNextButtonButton", "");
            Assert.True(b.HasCookie(".ASPXAUTH"));
            // A fresh Browser has no cookies, so its sign-in shows that the stored password works.
            var c = new Browser();
            c.Get("/Account/Login.aspx");
            c.Post("UserName", user, "Password", "secret1", "LoginButton", "");
            Assert.True(c.HasCookie(".ASPXAUTH"));
            Assert.EndsWith("/Default.aspx", c.Url);
        }

        [Fact]
        public void AutoCompleteService_AnswersAReportNameLookup()
        {
            var c = new System.Net.WebClient();
            // ASP.NET script services answer in JSON only to a JSON content type and wrap the
            // result in d; the test expects an empty list for the prefix Mold.
            c.Headers["Content-Type"] = "application/json; charset=utf-8";
            Assert.Equal("{\"d\":[]}", c.UploadString(Browser.Root + "/PeldeLio/Report/AutoCompleteWithReportName.asmx/GetCompletionList",
                "{\"prefixText\":\"Mold\",\"count\":10,\"contextKey\":\"\"}"));
        }
    }
}
