namespace Systex.Common
{
    /// <summary>
    /// The page the site's business pages build on (through Pat.MMSBLL.PageBase), with the kinds of
    /// message a page shows to its user.
    /// </summary>
    public class Common : System.Web.UI.Page
    {
        public enum MessageType { Critical, Alert, Error, error, Warning, Success }
    }
}
