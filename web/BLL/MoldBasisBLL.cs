using System;
using System.Data;
using System.Linq;
using Pat.MMSModel;

namespace Pat.MMSBLL
{
    /// <summary>Moulds (MMS_MOLD) and their status codes.</summary>
    public static class MoldBasisBLL
    {
        /// <summary>
        /// The mould an info names: model, version and factory, and the category, where "LENS" stands for
        /// every lens (numbered) category of the mould.
        /// </summary>
        private const string KeyCondition = "ModelNo = @model AND MoldVer = @ver AND Factory = @factory"
            + " AND (MoldCategory = @category OR (@category = 'LENS' AND MoldCategory GLOB '[0-9]*'))";

        private static object[] KeyArgs(MoldBasisInfo info)
        {
            return new object[] { "@model", info.Modelno, "@ver", info.Moldver, "@factory", info.Factory, "@category", info.Moldcategory };
        }

        private static DateTime OrNow(DateTime date)
        {
            return date == default(DateTime) ? DateTime.Now : date;
        }

        /// <summary>Moulds matching every non-empty argument.</summary>
        public static DataTable QueryConditionMoldInfo(string modelNo, string moldVer, string moldCategory, string statusCode)
        {
            return Db.Query("SELECT * FROM MMS_MOLD WHERE (@model = '' OR ModelNo = @model) AND (@ver = '' OR MoldVer = @ver)"
                + " AND (@category = '' OR MoldCategory = @category) AND (@status = '' OR StatusCode = @status) ORDER BY MoldCode",
                "@model", modelNo ?? "", "@ver", moldVer ?? "", "@category", moldCategory ?? "", "@status", statusCode ?? "");
        }

        public static DataTable QueryAllMoldInfo()
        {
            return Db.Query("SELECT * FROM MMS_MOLD ORDER BY MoldCode DESC");
        }

        /// <summary>The mould status codes (CODE, CODENAME) in code order.</summary>
        public static DataTable BindMoldStatus()
        {
            return Db.Query("SELECT CODE, CODENAME FROM MMS_MOLDSTATUS ORDER BY CAST(CODE AS INTEGER)");
        }

        /// <summary>The stored rows of the mould the info names (see KeyCondition).</summary>
        public static DataTable QueryMoldInfo(MoldBasisInfo info)
        {
            return Db.Query("SELECT * FROM MMS_MOLD WHERE " + KeyCondition, KeyArgs(info));
        }

        public static DataTable QueryMoldInfoByMoldCode(string moldCode)
        {
            return Db.Query("SELECT * FROM MMS_MOLD WHERE MoldCode = @code", "@code", moldCode);
        }

        /// <summary>
        /// Updates the mould with the info's MoldCode, or without one the mould its key names. Model, version,
        /// category and factory stay; of the rest only what the info holds (not null) is written.
        /// </summary>
        public static bool UpdateSingleMoldInfo(MoldBasisInfo info)
        {
            object[] args = KeyArgs(info).Concat(new object[] { "@code", string.IsNullOrEmpty(info.Moldcode) ? null : info.Moldcode,
                "@product", info.ProductName, "@cavs", info.Moldcavs, "@lens", info.Lensnum, "@opening", info.Opening,
                "@status", info.Statuscode, "@comment", info.Comment, "@modifier", info.Modifier, "@modifydate", OrNow(info.Modifydate) }).ToArray();
            return Db.Execute("UPDATE MMS_MOLD SET ProductName = COALESCE(@product, ProductName), MoldCavs = COALESCE(@cavs, MoldCavs),"
                + " LensNum = COALESCE(@lens, LensNum), Opening = COALESCE(@opening, Opening), StatusCode = COALESCE(@status, StatusCode),"
                + " Comment = COALESCE(@comment, Comment), Modifier = @modifier, ModifyDate = @modifydate"
                + " WHERE (@code IS NOT NULL AND MoldCode = @code) OR (@code IS NULL AND " + KeyCondition + ")", args) > 0;
        }

        /// <summary>
        /// Adds a mould under a new MoldCode: lensNo above 0 is the lens number it is stored under (its
        /// category), otherwise the info's category is. False when that mould exists already.
        /// </summary>
        public static bool InsertOneMoldBasis(MoldBasisInfo info, int lensNo, string productName)
        {
            string code = "M" + Db.NextNumbers("MoldCode", 1).ToString("D9");
            return Db.Execute("INSERT OR IGNORE INTO MMS_MOLD (MoldCode, ModelNo, MoldVer, MoldCategory, ProductName, MoldCavs, LensNum,"
                + " Opening, StatusCode, Factory, Comment, Creator, CreateDate, Modifier, ModifyDate) VALUES (@code, @model, @ver, @category,"
                + " @product, @cavs, @lens, @opening, @status, @factory, @comment, @creator, @createdate, @modifier, @modifydate)",
                "@code", code, "@model", info.Modelno, "@ver", info.Moldver, "@category", lensNo > 0 ? lensNo.ToString() : info.Moldcategory,
                "@product", productName, "@cavs", info.Moldcavs, "@lens", info.Lensnum, "@opening", info.Opening,
                "@status", info.Statuscode, "@factory", info.Factory, "@comment", info.Comment, "@creator", info.Creator,
                "@createdate", OrNow(info.Createdate), "@modifier", info.Modifier, "@modifydate", OrNow(info.Modifydate)) > 0;
        }
    }
}
