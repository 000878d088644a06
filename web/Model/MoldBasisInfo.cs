using System;

namespace Pat.MMSModel
{
    /// <summary>A mould (one row of MMS_MOLD): model, version and category name it, per factory.</summary>
    public class MoldBasisInfo
    {
        public string Moldcode { get; set; }
        public string Modelno { get; set; }
        public string Moldver { get; set; }
        /// <summary>HD, DW, CA, a lens number, or "LENS" for any lens of the mould.</summary>
        public string Moldcategory { get; set; }
        public string ProductName { get; set; }
        public string Moldcavs { get; set; }
        public string Lensnum { get; set; }
        public string Opening { get; set; }
        public string Statuscode { get; set; }
        public string Factory { get; set; }
        public string Comment { get; set; }
        public string Creator { get; set; }
        public DateTime Createdate { get; set; }
        public string Modifier { get; set; }
        public DateTime Modifydate { get; set; }
    }
}
