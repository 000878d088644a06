/*
 * Shared message codes and two format templates, kept as string constants so callers refer to them
 * by name.
 */
namespace MMS
{
    public class ERR
    {
        public const string NOTACTIVE="T-WRN-00064"; 
        public const string DOESEXIST = "T-ERR-00001";
        public const string NOTEXIST = "T-WRN-00063";
        public const string INVALIDTAG = "T-WRN-00001";
        public const string MATERIALNOTFOUND = "T-WRN-00135";
        public const string QTYLESSTHANZERO = "T-ERR-00002";
        public const string ATTRNOTFOUND = "T-WRN-00115";
        public const string INVALIDATTRTYPE = "T-WRN-00141";
        public const string NOTTERMINATED = "T-WRN-00065";
        public const string NOTHOLD = "T-WRN-00066";
        public const string NOTANDCANNOTDO = "T-WRN-00157";
        public const string ARGUMENTERROR = "T-ERR-00006";
        public const string ARGUMENTREQUIRED = "Argument : {0} is required!";
        /// <summary>
        /// Placeholder order is reversed: the first format argument fills the field name and the
        /// second the row, so callers pass the field before the row.
        /// </summary>
        public const string ARGUMENTSREQUIRED = "Row {1} : Field {0} is required!";
        public const string ATTRNOTACTIVE = "T-WRN-00133";
        public const string ATTRALREADYEXIST = "T-WRN-00134";
    }
}
