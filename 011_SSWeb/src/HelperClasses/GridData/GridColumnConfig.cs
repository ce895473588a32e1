using System;

namespace SSWeb.HelperClasses.GridData
{
    /// <summary>
    /// GridColumnConfig object for the grid data reports
    /// </summary>
    [Serializable]
    public class GridColumnConfig
    {
        /// <summary>
        /// Constructor
        /// </summary>
        public GridColumnConfig()
        {
            ID = 0;
            Name = string.Empty;
            SortOrder = 0;
            Selected = false;
            IsDefault = false;
            IsSortable = false;
            PrefixValue = string.Empty;
            Type = GridDataType.String;
        }

        /// <summary>
        /// Constructor
        /// </summary>
        /// <param name="id">The column id</param>
        /// <param name="name">The column name</param>
        /// <param name="isDefault">Whether or not this column is a default column</param>
        /// <param name="type">Which column type this column is</param>
        public GridColumnConfig(int id, string name, bool isDefault, GridDataType type)
        {
            ID = id;
            Name = name;
            // The new column is placed in id order, and a default column starts out both selected
            // and sortable.
            SortOrder = id;
            Selected = isDefault;
            IsDefault = isDefault;
            IsSortable = isDefault;
            Type = type;
            PrefixValue = string.Empty;
        }

        /// <summary>
        /// A prefix value used when saving columns on the grid data reoport page
        /// </summary>
        public string PrefixValue { get; set; }
        /// <summary>
        /// The column's ID
        /// </summary>
        public int ID { get; set; }
        /// <summary>
        /// The column's name
        /// </summary>
        public string Name { get; set; }
        /// <summary>
        /// The sort order of the column
        /// </summary>
        public int SortOrder { get; set; }
        /// <summary>
        /// Whether the column is selected or not
        /// </summary>
        public bool Selected { get; set; }
        /// <summary>
        /// Whether the column is a default column or not
        /// </summary>
        public bool IsDefault { get; set; }
        /// <summary>
        /// The column's data type
        /// </summary>
        public GridDataType Type { get; set; }
        /// <summary>
        /// Whether the column is sortable or not
        /// </summary>
        public bool IsSortable { get; set; }

        /// <summary>
        /// An HTML representation of a checkbox in case this column is selected
        /// </summary>
        public string SelectedCheckbox
        {
            // The checkbox name and id both come from ID, so form posts can be mapped back to the
            // column.
            get { return string.Format("<input type=\"checkbox\" name=\"chk_column_{0}\" id=\"chk_column_{1}\" {2}></input>", ID, ID, Selected ? "checked=\"checked\"" : ""); }
        }
    }
}
