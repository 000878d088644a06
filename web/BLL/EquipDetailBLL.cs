using System.Data;

namespace Pat.MMSBLL
{
    /// <summary>The machines (MMS_EQUIP) cores are worked on.</summary>
    public static class EquipDetailBLL
    {
        public static DataTable QueryAllEquipInfo()
        {
            return Db.Query("SELECT PropertyID, EqpName, Manufacturer, Model FROM MMS_EQUIP ORDER BY PropertyID");
        }

        /// <summary>Name, manufacturer and model first (the add dialog reads them by position), then PropertyID.</summary>
        public static DataTable QueryAllEqpID_Manufacturer_Name()
        {
            return Db.Query("SELECT EqpName, Manufacturer, Model, PropertyID FROM MMS_EQUIP ORDER BY PropertyID");
        }
    }
}
