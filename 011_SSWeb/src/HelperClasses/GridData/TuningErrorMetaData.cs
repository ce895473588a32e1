/*
 * Keeps the search, filter and sort state of the tuning error grid in the user's session under one
 * key, so it survives moving from page to page. GetLocalInstance returns the stored object or
 * creates, stores and returns a default one; Save writes a given object back under the same key;
 * RemoveLocalInstance clears the slot. GetSortString turns the stored sort field and order into an
 * order-by fragment.
 */
using System;
using System.Web;
using EvbeDex.Common;

namespace SSWeb.HelperClasses.GridData
{
    public class TuningErrorMetaData : MetaDataBase
    {
        public int SiteId { get; set; }
        public string Status { get; set; }
        public string Type { get; set; }
        public string Group { get; set; }
        public bool GroupByPage { get; set; }

        public override string GetSortString()
        {
            // A null or empty field is written back as "Default", so later calls see it; it falls
            // through to the default branch.
            if (SortField.IsNullOrEmpty())
                SortField = "Default";

            if (SortOrder.IsNullOrEmpty())
                SortOrder = "ASC";

            // Any order other than DESC, ignoring case and surrounding spaces, becomes ASC: " desc
            // " gives DESC and "down" gives ASC.
            string direction = string.Equals(SortOrder.Trim(), "DESC", StringComparison.OrdinalIgnoreCase) ? "DESC" : "ASC";

            // Matching ignores case, so "HIGH" with order "desc" yields "High DESC". Unknown
            // fields, including "Default", sort by SiteName.
            switch (SortField.ToLowerInvariant())
            {
                case "sitename":
                    return string.Format("SiteName {0}", direction);
                case "type":
                    return string.Format("Type {0}", direction);
                case "status":
                    return string.Format("Status {0}", direction);
                case "high":
                    return string.Format("High {0}", direction);
                case "medium":
                    return string.Format("Medium {0}", direction);
                case "low":
                    return string.Format("Low {0}", direction);
                case "dismissed":
                    return string.Format("Dismissed {0}", direction);
                default:
                    return string.Format("SiteName {0}", direction);
            }
        }

        public override void Save(MetaDataBase md)
        {
            // Stores md, not this instance, under the key GetLocalInstance reads.
            HttpContext.Current.Session["TuningErrorMetaData"] = md;
        }

        /// <summary>
        /// Initializes metadata object for tuningerror.aspx in the user's session
        /// </summary>
        /// <returns></returns>
        public static TuningErrorMetaData GetLocalInstance()
        {
            var o = HttpContext.Current.Session["TuningErrorMetaData"];

            // On first use in a session, a default instance is stored before it is returned, so
            // later calls get that same object.
            if (o == null)
            {
                var md = new TuningErrorMetaData
                {
                    SiteId = 0,
                    SearchQuery = "",
                    Status = "",
                    Type = "",
                    Group = "",
                    GroupByPage = false
                };

                HttpContext.Current.Session["TuningErrorMetaData"] = md;
                return md;
            }

            // If the slot holds an object of another type, the as cast yields null.
            return o as TuningErrorMetaData;
        }

        public static void RemoveLocalInstance(HttpContext context)
        {
            // After this, the next GetLocalInstance call builds a fresh default instance.
            HttpContext.Current.Session["TuningErrorMetaData"] = null;
        }
    }
}
