namespace RalveLia.Config.GridColumn
{
    /// <summary>
    /// Describes one selectable grid column: id, name, sort position, selection, default and
    /// sortable flags, data type and prefix. It can render its own selection checkbox and is marked
    /// serializable.
    /// </summary>
    [System.Serializable]
    public class GridColumnConfig
    {
        public GridColumnConfig()
        {
            // Every column starts unselected, not default and not sortable, typed as String.
            ID = 0;
            Name = string.Empty;
            SortOrder = 0;
            Selected = false;
            IsDefault = false;
            IsSortable = false;
            PrefixValue = string.Empty;
            Type = GridDataType.String;
        }

        public GridColumnConfig(int ID, string Name, bool IsDefault, GridDataType Type)
        {
            this.ID = ID;
            this.Name = Name;
            // SortOrder starts equal to ID, and IsDefault also sets Selected and IsSortable.
            // Example: (3, "Status", true, …) gives SortOrder 3 and a column that is selected and
            // sortable.
            SortOrder = ID;
            Selected = IsDefault;
            this.IsDefault = IsDefault;
            IsSortable = IsDefault;
            this.Type = Type;
            PrefixValue = string.Empty;
        }

        public string PrefixValue { get; set; }

        public int ID { get; set; }

        public string Name { get; set; }

        public int SortOrder { get; set; }

        public bool Selected { get; set; }

        public string SelectedCheckbox
        {
            get
            {
                // Name and id are both "chk_column_" plus ID, and the checked attribute appears
                // only when Selected. Example: ID 7 selected gives name="chk_column_7" with
                // checked="checked".
                return string.Format("<input type=\"checkbox\" name=\"chk_column_{1}\" id=\"chk_column_{1}\" {0}></input>",
                                     Selected ? "checked=\"checked\"" : "", ID);
            }
        }

        public bool IsDefault { get; set; }

        public GridDataType Type { get; set; }

        public bool IsSortable { get; set; }
    }
}
