/*
 * Keeps the sort and search settings of an error grid in the ASP.NET session under the key
 * "ErrorMetaData", creates a default on first access, and turns the chosen sort field into a sort
 * expression.
 */
namespace SSWeb.HelperClasses.GridData
{
    using System;
    using System.Web;
    using System.Web.UI;

    public class ErrorMetaData : MetaDataBase
    {
        /// <summary>
        /// Empty values are written back as "Default" and "ASC". The field is matched without
        /// regard to case, and unknown fields fall back to SiteName. Example: field "STATUS" with
        /// order "DESC" gives "Status DESC". SortOrder is appended as it is.
        /// </summary>
        public override string GetSortString()
        {
            if (SortField.IsNullOrEmpty())
                SortField = "Default";
            if (SortOrder.IsNullOrEmpty())
                SortOrder = "ASC";

            switch (SortField.ToLowerInvariant())
            {
                case "default":
                case "sitename":
                    return "SiteName " + SortOrder;
                case "type":
                    return "Type " + SortOrder;
                case "status":
                    return "Status " + SortOrder;
                default:
                    return "SiteName " + SortOrder;
            }
        }

        public override void Save(MetaDataBase md)
        {
            // Stores the argument md, not this instance.
            HttpContext.Current.Session["ErrorMetaData"] = md;
        }

        public static ErrorMetaData GetLocalInstance()
        {
            object sessionObj = HttpContext.Current.Session["ErrorMetaData"];
            if (sessionObj == null)
            {
                var md = new ErrorMetaData { SearchQuery = "" };
                HttpContext.Current.Session["ErrorMetaData"] = md;
                return md;
            }
            // Returns null if the session key holds an object of another type.
            return sessionObj as ErrorMetaData;
        }

        public static void RemoveLocalInstance(HttpContext context)
        {
            // Clearing the key makes the next GetLocalInstance create a fresh default.
            HttpContext.Current.Session["ErrorMetaData"] = null;
        }
    }
}
