using System;
using System.Web;
using EvbeDex.Common.Utilities;

namespace SSWeb.HelperClasses.GridData.CustomReports
{
    /// <summary>
    /// This class represents the information that should be shown for each row in the custom reports grid.
    /// </summary>
    public class CustomReportGridRow
    {
        /// <summary>
        /// Constructor that initializes the object.  This is used for databinding in the grid.
        /// </summary>
        public CustomReportGridRow()
        {
            // Starts with an empty name and zero items, so a row bound before being filled still
            // shows defined values.
            Name = "";
            Items = 0;
        }

        /// <summary>
        /// Gets/sets the ID of the custom report.
        /// </summary>
        public string CustomReportID { get; set; }
        /// <summary>
        /// Gets/sets the name of the custom report that will be displayed in the grid.
        /// </summary>
        public string Name { get; set; }
        /// <summary>
        /// Gets/sets the number of items in the custom report.
        /// </summary>
        public int Items { get; set; }

        /// <summary>
        /// Gets the URL to edit the given custom report.
        /// </summary>
        public string EditURL
        {
            get
            {
                // Links to the edit page for this report under the application's virtual path; the
                // report id goes in the query string exactly as stored.
                return String.Format("{0}Client/frmCustomReport.aspx?guid={1}", EvbeDex.Web.WebPath.VirtualAppPath, CustomReportID);
            }
        }
    }
}
