/*
 * Turns a subclass's numbered column catalogue into grid columns, using the ordered list of signed
 * column ids held in the application config settings. Subclasses supply the column count, a
 * 1-based GetColumn and a matching DataFieldLookup. GetAll reads the stored list or falls back to
 * the defaults, and SetAll writes a list back. The Generate methods keep only selected,
 * non-deprecated columns in SortOrder and turn them into a comma-joined field list, per-field
 * dictionaries or grid column objects. Each Generate call re-reads AppConfigFile.Settings, and the
 * stored list is always SitesColumnsData, whatever the subclass.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Web;
using EvbeDex.Common;
using EvbeDex.Common.Utilities.TimeZone;
using RalveLia.Config.ConfigFiles;
using System.Web.UI.WebControls;
using EvbeDex.HyperControls;
using TimeZoneInfo = EvbeDex.Common.Utilities.TimeZone.TimeZoneInfo;

namespace SSWeb.HelperClasses.GridData.GridColumnFactory
{
    /// <summary>
    /// Base class for all column factorys
    /// </summary>
    public abstract partial class GridColumnFactoryBase
    {
        /// <summary>
        /// Number of columns the subclass defines; sizes both DefaultColumns and the id array
        /// written by SetAll.
        /// </summary>
        public abstract int Columns { get; }

        /// <summary>
        /// Lookup a column definition from the id. the numbers are 1 based.
        /// </summary>
        /// <param name="i"></param>
        /// <returns></returns>
        public abstract GridColumnConfig GetColumn(int i);

        /// <summary>
        /// Lookup the data field from the colum id.
        /// </summary>
        /// <param name="id"></param>
        /// <returns></returns>
        public abstract string DataFieldLookup(int id);

        /// <summary>
        /// We need a way to get default values to reset
        /// </summary>
        public Dictionary<int, GridColumnConfig> DefaultColumns
        {
            get
            {
                // Keys are 0-based while GetColumn ids are 1-based, so with 4 columns key 0 holds
                // column 1 and key 3 holds column 4.
                var defaults = new Dictionary<int, GridColumnConfig>();
                for (int i = 0; i < Columns; i++)
                    defaults[i] = GetColumn(i + 1);
                return defaults;
            }
        }

        // Override this method in deprecated columns
        public virtual bool IsDeprecated(int id)
        {
            return false;
        }

        public List<GridColumnConfig> GetAll(ConfigSettings settings)
        {
            var d = DefaultColumns;

            var columns = new List<GridColumnConfig>();
            // With no settings or an empty stored list, the default columns are used, with
            // whatever Selected and SortOrder values GetColumn gave them.
            if (settings == null || settings.SitesColumnsData.Count() <= 0)
                foreach (var c in DefaultColumns)
                    columns.Add(c.Value);
            else
            {
                var i = 0;
                foreach (var col in settings.SitesColumnsData)
                {
                    // SortOrder is the 1-based position in the stored list, so the list order is
                    // the display order.
                    i++;
                    // A stored value of zero counts as not selected and is looked up as id 0,
                    // which a 1-based factory returns as null, so it is skipped.
                    var isSelected = col > 0;

                    // Have to work with absolute value because negative values mean not visible
                    var colId = col;
                    if (colId < 0)
                        colId *= -1;

                    var col_config = GetColumn(colId);
                    // Ids the factory no longer knows are dropped rather than failing the whole
                    // list.
                    if (col_config != null)
                    {
                        col_config.Selected = isSelected;
                        col_config.SortOrder = i;
                        columns.Add(col_config);
                    }
                }
            }

            return columns.Where(gcc => !IsDeprecated(gcc.ID)).ToList();
        }

        public void SetAll(List<GridColumnConfig> ColumnConfigs, ConfigSettings settings)
        {
            // Slots not written by the loop stay 0; each config's SortOrder must lie in 1..Columns
            // or the index is out of range, and two configs with the same SortOrder overwrite each
            // other.
            var ids = new int[Columns];
            // Write the column order of the true coloumns
            foreach (var c in ColumnConfigs)
            {
                if (c.Selected)
                    ids[c.SortOrder - 1] = c.ID;
                else
                    ids[c.SortOrder - 1] = c.ID * -1;
            }

            // Encodes visibility in the sign, so a hidden column with id 3 at SortOrder 2 is
            // stored as -3 in slot 1, which GetAll reads back as unselected at position 2.
            settings.SitesColumnsData = ids.ToList();
            // Settings must be non-null here; the whole settings object is assigned back so the
            // next GetAll call sees the new order.
            AppConfigFile.Settings = settings;
        }

        public string GenerateMultiLineString()
        {
            // Example with a stored list of 2, -1, 3, 4 in the sites factory: column 1 is hidden,
            // so the result is SiteID,ServerName,CurrentState.
            var datafields = GetAll(AppConfigFile.Settings).Where(p => !IsDeprecated(p.ID) && p.Selected)
                                                           .OrderBy(p => p.SortOrder)
                                                           .Select(p => DataFieldLookup(p.ID))
                                                           .ToArray();
            return string.Join(",", datafields);
        }

        public Dictionary<string, string> GenerateEmptyStringValues()
        {
            // Each selected field maps to the global "@NoDataFormat" text formatted with the
            // column name; ToDictionary throws if the same id appears twice in the stored list,
            // because both entries give the same field key.
            return GetAll(AppConfigFile.Settings).Where(p => !IsDeprecated(p.ID) && p.Selected)
                                          .OrderBy(p => p.SortOrder)
                                          .ToDictionary(p => DataFieldLookup(p.ID), p => String.Format(ResourceManager.GetGlobalResourceString("@NoDataFormat"), p.Name));
        }

        public Dictionary<string, string> GeneratePrefixStringValues()
        {
            // Same selection and order as above, but each field maps to the column's PrefixValue.
            return GetAll(AppConfigFile.Settings).Where(p => !IsDeprecated(p.ID) && p.Selected)
                                          .OrderBy(p => p.SortOrder)
                                          .ToDictionary(p => DataFieldLookup(p.ID), p => p.PrefixValue);
        }

        public List<HGDataColumn> GenerateColumns()
        {
            var columns = new List<HGDataColumn>();
            foreach (var c in GetAll(AppConfigFile.Settings).Where(p => !IsDeprecated(p.ID) && p.Selected)
                                                            .OrderBy(p => p.SortOrder))
            {
                // The current user is passed through so date and time columns can use that user's
                // site time zone.
                columns.Add(CreateColumn(c, DataFieldLookup(c.ID), Authentication.CurrentUser));
            }
            return columns;
        }

        #region CreateColumns

        /// <summary>
        /// Picks a column builder by the config's data type; an unknown type returns null before
        /// any sorting is set up.
        /// </summary>
        private HGDataColumn CreateColumn(GridColumnConfig config, string dataField, ConfigUser user)
        {
            var headerText = config.Name;
            var gdt = config.Type;
            HGDataColumn c = null;
            switch (gdt)
            {
                case GridDataType.String:
                    // String and StringHtml differ only in the encode flag, which sets HtmlEncode
                    // on the column.
                    c = CreateStringColumn(headerText, dataField, true);
                    break;
                case GridDataType.StringHtml:
                    c = CreateStringColumn(headerText, dataField, false);
                    break;
                case GridDataType.Image:
                    c = CreateImageColumn(headerText, dataField);
                    break;
                case GridDataType.Link:
                    c = CreateLinkColumn(headerText, dataField);
                    break;
                case GridDataType.Number:
                    c = CreateNumberColumn(headerText, dataField);
                    break;
                case GridDataType.DateTime:
                    c = CreateDateTimeColumn(headerText, dataField, user);
                    break;
                case GridDataType.TimeSpan:
                    c = CreateTimeSpanColumn(headerText, dataField);
                    break;
                default:
                    return null;
            }
            if (config.IsSortable)
                c.EnableSorting(dataField, dataField + " desc", dataField);
            return c;
        }

        private HGDataColumn CreateStringColumn(string headerText, string dataField, bool encode)
        {
            var c = new HGDataColumn(dataField, headerText);
            c.DashOnEmpty = true;
            c.HorizontalAlign = HorizontalAlign.Left;
            c.HtmlEncode = encode;
            return c;
        }

        private HGLinkColumn CreateLinkColumn(string headerText, string dataField)
        {
            var c = new HGLinkColumn();
            c.HeaderText = headerText;
            c.DashOnEmpty = true;
            // The link opens in a new browser window, and the "{0}" format uses the field's value
            // unchanged as the URL.
            c.NavigateTarget = "_blank";
            c.NavigateUrlFormatString = "{0}";
            c.NavigateUrlField = dataField;
            c.HorizontalAlign = HorizontalAlign.Left;
            c.HtmlEncode = true;
            return c;
        }

        private HGDataColumn CreateNumberColumn(string headerText, string dataField)
        {
            var c = new HGNumberColumn(dataField, headerText);
            c.DashOnEmpty = true;
            c.DashOnZero = true;
            c.HorizontalAlign = HorizontalAlign.Center;
            return c;
        }

        private HGDataColumn CreateDateTimeColumn(string headerText, string dataField, ConfigUser user)
        {
            var c = new HGDateTimeColumn(dataField, headerText);
            c.DashOnEmpty = true;
            c.DashOnZero = true;
            c.HorizontalAlign = HorizontalAlign.Center;
            // The time zone is fixed when the column is built, so it reflects the user at the time
            // GenerateColumns is called.
            c.TimeZone = GetUsersTimeZone(user);
            return c;
        }

        private HGDataColumn CreateTimeSpanColumn(string headerText, string dataField)
        {
            // The value is a number of seconds, shown as a duration.
            var c = new HGDataColumn(dataField, headerText);
            c.DashOnEmpty = true;
            c.DataFormatString = "{0:c}";
            c.HorizontalAlign = HorizontalAlign.Center;
            return c;
        }

        private HGDataColumn CreateImageColumn(string headerText, string dataField)
        {
            return null;
        }

        #endregion

        private TimeZoneInfo GetUsersTimeZone(ConfigUser user)
        {
            // Without a user the system time zone is used; otherwise the TimeZoneIndex from the
            // user's site settings is resolved through GetValidTimeZone.
            if (user == null)
                return TimeZoneImporter.GetSystemTimeZone();
            else
                return TimeZoneImporter.GetValidTimeZone(user.GetSite().GetSiteSettings().TimeZoneIndex, true);
        }
    }
}
