/*
 * Fills the pages' cascading choice lists from MMS_MOLD: all models, then the versions of one
 * model, then the categories of one model and version. Each query returns one sorted column of
 * distinct values, named in upper case, with parameter names and values passed to Db.Query in
 * pairs.
 */
using System.Data;

namespace Pat.MMSBLL
{
    /// <summary>The choice lists the pages fill from the stored moulds: models, their versions, their categories.</summary>
    public static class BasicBLL
    {
        public static DataTable QueryProduct()
        {
            return Db.Query("SELECT DISTINCT ModelNo AS MODELNO FROM MMS_MOLD ORDER BY ModelNo");
        }

        public static DataTable QueryMoldByProduct(string modelNo)
        {
            return Db.Query("SELECT DISTINCT MoldVer AS MOLDVER FROM MMS_MOLD WHERE ModelNo = @model ORDER BY MoldVer", "@model", modelNo);
        }

        public static DataTable QueryMoldCategoryByProductAndMold(string modelNo, string moldVer)
        {
            return Db.Query("SELECT DISTINCT MoldCategory AS MOLDCATEGORY FROM MMS_MOLD WHERE ModelNo = @model AND MoldVer = @ver ORDER BY MoldCategory",
                "@model", modelNo, "@ver", moldVer);
        }
    }
}
