using System;
using System.Collections.ObjectModel;
using System.Data;
using Pat.MMSModel;

namespace Pat.MMSBLL
{
    /// <summary>Mould components (MMS_COMP), their status codes and sequence codes.</summary>
    public static class CompBasisBLL
    {
        /// <summary>Status code of a component in use: it is never deleted.</summary>
        private const string InUse = "2";

        /// <summary>The component status codes (CODE, CODENAME) in code order.</summary>
        public static DataTable BindCompStatus()
        {
            return Db.Query("SELECT CODE, CODENAME FROM MMS_COMPSTATUS ORDER BY CAST(CODE AS INTEGER)");
        }

        /// <summary>Components matching every non-empty argument; the laser code matches any part of it.</summary>
        public static DataTable QueryCompList(string modelNo, string moldVer, string laserCode, string compName, string statusCode, string moldSide)
        {
            return Db.Query("SELECT * FROM MMS_COMP WHERE (@model = '' OR ModelNo = @model) AND (@ver = '' OR MoldVer = @ver)"
                + " AND (@laser = '' OR LaserCode LIKE '%' || @laser || '%') AND (@name = '' OR CompName = @name)"
                + " AND (@status = '' OR StatusCode = @status) AND (@side = '' OR MoldSide = @side) ORDER BY ModifyDate DESC",
                "@model", modelNo ?? "", "@ver", moldVer ?? "", "@laser", laserCode ?? "", "@name", compName ?? "",
                "@status", statusCode ?? "", "@side", moldSide ?? "");
        }

        public static DataTable QueryAllCompInfo()
        {
            return Db.Query("SELECT * FROM MMS_COMP ORDER BY ModifyDate DESC");
        }

        public static DataTable GetCompData(string seqCode)
        {
            return Db.Query("SELECT * FROM MMS_COMP WHERE SeqCode = @seq", "@seq", seqCode);
        }

        /// <summary>Deletes the component unless it is in use; true when it was deleted.</summary>
        public static bool DeleteCompData(string seqCode, string user)
        {
            return Db.Execute("DELETE FROM MMS_COMP WHERE SeqCode = @seq AND IFNULL(StatusCode, '') <> @inUse",
                "@seq", seqCode, "@inUse", InUse) > 0;
        }

        /// <summary>The next count codes of the named sequence, ten digits each ("0000000001", ...).</summary>
        public static ReadOnlyCollection<string> GetSequenceNumbers(string name, int count)
        {
            long first = Db.NextNumbers(name, count);
            string[] codes = new string[count];
            for (int i = 0; i < count; i++)
            {
                codes[i] = (first + i).ToString("D10");
            }
            return Array.AsReadOnly(codes);
        }

        /// <summary>Adds the component, created and modified now.</summary>
        public static bool InsertCompInfo(CompBasisInfo info)
        {
            DateTime now = DateTime.Now;
            return Db.Execute("INSERT INTO MMS_COMP (SeqCode, CompName, ModelNo, MoldVer, MoldCategory, ProductName, CavNo, MoldSide,"
                + " LaserCode, MoldDrawVer, WorkingDate, Worker, EquipCode, StatusCode, Factory, Comment, Creator, CreateDate, Modifier,"
                + " ModifyDate) VALUES (@seq, @name, @model, @ver, @category, @product, @cav, @side, @laser, @drawver, @workdate,"
                + " @worker, @equip, @status, @factory, @comment, @creator, @now, @modifier, @now)",
                "@seq", info.Seqcode, "@name", info.Compname, "@model", info.Modelno, "@ver", info.Moldver,
                "@category", info.Moldcategory, "@product", info.ProductName, "@cav", info.Cavno, "@side", info.Moldside,
                "@laser", info.Lasercode, "@drawver", info.Molddrawver, "@workdate", info.Workingdate, "@worker", info.Worker,
                "@equip", info.Equipcode, "@status", info.Statuscode, "@factory", info.Factory, "@comment", info.Comment,
                "@creator", info.Creator, "@now", now, "@modifier", info.Modifier) == 1;
        }
    }
}
