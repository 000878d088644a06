using System;
using System.Data;
using System.IO;
using Pat.MMSBLL;
using Pat.MMSModel;
using Xunit;

namespace Web.Tests
{
    /// <summary>The business layer as the pages call it, on a new SQLite file in a temporary folder.</summary>
    public class BllTests
    {
        static BllTests()
        {
            AppDomain.CurrentDomain.SetData("DataDirectory", Path.Combine(Path.GetTempPath(), "mms-bll-" + Guid.NewGuid().ToString("N")));
        }

        private static MoldBasisInfo Mould(string model, string category, string status)
        {
            return new MoldBasisInfo { Modelno = model, Moldver = "A", Moldcategory = category, Moldcavs = "8", Opening = "Y",
                Statuscode = status, Factory = "F1", Creator = "u", Modifier = "u" };
        }

        private static CompBasisInfo Comp(string seq, string laser, string status)
        {
            return new CompBasisInfo { Seqcode = seq, Compname = "模仁", Modelno = "C1", Moldver = "A", Moldside = "C",
                Lasercode = laser, Statuscode = status, Workingdate = DateTime.Today, Factory = "F1" };
        }

        [Fact]
        public void QueryFiltersAndPageHoldsSortedRowsWithTotal()
        {
            foreach (string c in new[] { "HD", "DW", "CA" }) Assert.True(MoldBasisBLL.InsertOneMoldBasis(Mould("PAGE01", c, "1"), 0, ""));
            Assert.True(MoldBasisBLL.InsertOneMoldBasis(Mould("PAGE01", "HD", "2"), 1, "L1"));

            DataTable found = MoldBasisBLL.QueryConditionMoldInfo("PAGE01", "A", "", "1");
            int total = 0;
            DataTable page = new PageBase().QueryLikeCondition(found.Copy(), "MoldCategory DESC", 1, 2, ref total);

            Assert.Equal(3, total);
            Assert.Equal(1, page.Rows.Count);
            Assert.Equal("CA", page.Rows[0]["MoldCategory"]);
            Assert.Null(new PageBase().QueryLikeCondition(found.Copy(), "", 2, 2, ref total));
        }

        [Fact]
        public void InsertedLensIsFoundOnceAndUpdatedByItsCode()
        {
            MoldBasisInfo mo = Mould("LENS01", "LENS", "1");
            Assert.True(MoldBasisBLL.InsertOneMoldBasis(mo, 2, "Lens two"));
            Assert.False(MoldBasisBLL.InsertOneMoldBasis(mo, 2, "again"));

            DataTable found = MoldBasisBLL.QueryMoldInfo(mo);
            Assert.Equal(1, found.Rows.Count);
            DataRow row = found.Rows[0];
            Assert.Equal("2", row["MoldCategory"]);
            Assert.True(MoldBasisBLL.UpdateSingleMoldInfo(new MoldBasisInfo { Moldcode = row["MoldCode"].ToString(), Statuscode = "3", Modifier = "v" }));

            row = MoldBasisBLL.QueryMoldInfoByMoldCode(row["MoldCode"].ToString()).Rows[0];
            Assert.Equal("3", row["StatusCode"]);
            Assert.Equal("Lens two", row["ProductName"]);
        }

        [Fact]
        public void SequenceNumbersFollowOneAnother()
        {
            var first = CompBasisBLL.GetSequenceNumbers("T", 2);
            var next = CompBasisBLL.GetSequenceNumbers("T", 1);
            Assert.Equal(new[] { "0000000001", "0000000002" }, first);
            Assert.Equal("0000000003", next[0]);
        }

        [Fact]
        public void InsertedComponentIsFoundAndDeleteKeepsOneInUse()
        {
            Assert.True(CompBasisBLL.InsertCompInfo(Comp("S1", "LX-1001", "1")));
            Assert.True(CompBasisBLL.InsertCompInfo(Comp("S2", "LX-1002", "2")));
            Assert.Equal(2, CompBasisBLL.QueryCompList("C1", "", "LX-100", "模仁", "", "C").Rows.Count);

            Assert.True(CompBasisBLL.DeleteCompData("S1", "u"));
            Assert.False(CompBasisBLL.DeleteCompData("S2", "u"));
            Assert.Empty(CompBasisBLL.GetCompData("S1").Rows);
            Assert.Equal("2", CompBasisBLL.GetCompData("S2").Rows[0]["StatusCode"]);
        }
    }
}
