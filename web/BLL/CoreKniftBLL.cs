using System.Data;

namespace Pat.MMSBLL
{
    /// <summary>The knives (MMS_KNIFT) cores are cut with.</summary>
    public static class CoreKniftBLL
    {
        public static DataTable QueryAllKniftNo()
        {
            return Db.Query("SELECT KniftCode FROM MMS_KNIFT ORDER BY KniftCode");
        }
    }
}
