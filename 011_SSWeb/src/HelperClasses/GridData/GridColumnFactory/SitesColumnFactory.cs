/*
 * Defines the four site grid columns, matching each 1-based id to a header, a sortable string type
 * and a data field name. GetColumn and DataFieldLookup must use the same ids, because the base
 * class maps stored ids through both.
 */
using System;
using System.Web;

namespace SSWeb.HelperClasses.GridData.GridColumnFactory
{
    /// <summary>
    /// Data column factory for site grids.
    /// </summary>
    public class SitesColumnFactory: GridColumnFactoryBase
    {
        public override int Columns
        {
            get
            {
                return 4;
            }
        }

        /// <summary>
        /// Ids outside 1..4, including 0, return null, so GetAll skips them.
        /// </summary>
        public override GridColumnConfig GetColumn(int i)
        {
            switch (i)
            {
                case 1:
                    return new GridColumnConfig(1, GlobalStrings.SiteName, true, GridDataType.String);
                case 2:
                    return new GridColumnConfig(2, GlobalStrings.SiteId, true, GridDataType.String);
                case 3:
                    return new GridColumnConfig(3, GlobalStrings.ServerName, true, GridDataType.String);
                case 4:
                    return new GridColumnConfig(4, GlobalStrings.Status, true, GridDataType.String);
                default:
                    return null;
            }
        }

        /// <summary>
        /// Returns the data field bound to each id; for example, id 4 returns "CurrentState".
        /// </summary>
        public override string DataFieldLookup(int id)
        {
            switch (id)
            {

                case 1:
                    return "Name";
                case 2:
                    return "SiteID";
                case 3:
                    return "ServerName";
                case 4:
                    return "CurrentState";
                default:
                    return null;
            }
        }

        #region Deprecated Code
        /// <summary>
        /// No site column is deprecated, so the base class filtering keeps every column.
        /// </summary>
        public override bool IsDeprecated(int id)
        {
            return false;
        }
        #endregion
    }
}
