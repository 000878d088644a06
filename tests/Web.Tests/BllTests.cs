/*
 * Runs the mould and sequence business calls against a fresh database for each test: the
 * constructor points DataDirectory at a new temporary folder and Dispose deletes it, so no rows or
 * sequence values carry over from one test to the next.
 */
using System;
using System.Data;
using System.IO;
using Pat.MMSBLL;
using Pat.MMSModel;
using Xunit;

namespace Web.Tests
{
    /// <summary>The business layer as the pages call it, on a new SQLite file in a temporary folder that each test removes.</summary>
    public class BllTests : IDisposable
    {
        /// <summary>
        /// xUnit creates a new instance for each test, so each test gets its own folder name.
        /// </summary>
        readonly string folder = Path.Combine(Path.GetTempPath(), "mms-bll-" + Guid.NewGuid().ToString("N"));

        public BllTests() { AppDomain.CurrentDomain.SetData("DataDirectory", folder); }

        public void Dispose() { Directory.Delete(folder, true); }

        private static MoldBasisInfo Mould(string model, string category, string status)
        {
            return new MoldBasisInfo { Modelno = model, Moldver = "A", Moldcategory = category, Moldcavs = "8", Opening = "Y",
                Statuscode = status, Factory = "F1", Creator = "u", Modifier = "u" };
        }

        [Fact]
        public void InsertedLensIsFoundOnceAndUpdatedByItsCode()
        {
            MoldBasisInfo mo = Mould("LENS01", "LENS", "1");
            Assert.True(MoldBasisBLL.InsertOneMoldBasis(mo, 2, "Lens two"));
            // Inserting the same mould a second time must return false rather than add a second
            // row.
            Assert.False(MoldBasisBLL.InsertOneMoldBasis(mo, 2, "again"));

            DataTable found = MoldBasisBLL.QueryMoldInfo(mo);
            Assert.Equal(1, found.Rows.Count);
            DataRow row = found.Rows[0];
            Assert.Equal("2", row["MoldCategory"]);
            // Only the code, status and modifier are set here; the checks below expect the status
            // to change and the product name from the insert to remain.
            Assert.True(MoldBasisBLL.UpdateSingleMoldInfo(new MoldBasisInfo { Moldcode = row["MoldCode"].ToString(), Statuscode = "3", Modifier = "v" }));

            row = MoldBasisBLL.QueryMoldInfoByMoldCode(row["MoldCode"].ToString()).Rows[0];
            Assert.Equal("3", row["StatusCode"]);
            Assert.Equal("Lens two", row["ProductName"]);
        }

        [Fact]
        public void SequenceNumbersFollowOneAnother()
        {
            // Holds only on a fresh sequence: the first call returns numbers 1 and 2, and the next
            // call goes on at 3, each padded to ten digits.
            var first = CompBasisBLL.GetSequenceNumbers("T", 2);
            var next = CompBasisBLL.GetSequenceNumbers("T", 1);
            Assert.Equal(new[] { "0000000001", "0000000002" }, first);
            Assert.Equal("0000000003", next[0]);
        }
    }
}
