/*
 * Holds one component's fields as plain settable properties with no logic, so nothing checks or
 * fills them; unlike MoldBasisInfo it has Creator and Modifier but no creation or modification
 * dates.
 */
using System;

namespace Pat.MMSModel
{
    /// <summary>A mould component (one row of MMS_COMP), named by its sequence code.</summary>
    public class CompBasisInfo
    {
        public string Seqcode { get; set; }
        public string Compname { get; set; }
        public string Modelno { get; set; }
        public string Moldver { get; set; }
        public string Moldcategory { get; set; }
        public string ProductName { get; set; }
        public string Cavno { get; set; }
        public string Moldside { get; set; }
        public string Lasercode { get; set; }
        public string Molddrawver { get; set; }
        /// <summary>
        /// Being a DateTime, it is never null: left unset it holds default(DateTime), which callers
        /// must compare against to tell "not given".
        /// </summary>
        public DateTime Workingdate { get; set; }
        public string Worker { get; set; }
        public string Equipcode { get; set; }
        public string Statuscode { get; set; }
        public string Factory { get; set; }
        public string Comment { get; set; }
        public string Creator { get; set; }
        public string Modifier { get; set; }
    }
}
