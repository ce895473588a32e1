/*
 * Adds client mouseover and mouseout handlers to the data rows of a DataGrid, so a row gains
 * HoverCssClass while the pointer is over it.
 */
using System.ComponentModel;
using System.Web.UI;
using System.Web.UI.WebControls;

namespace EvbeDex.Web.Controls
{
    /// <summary>
    /// Data grid whose data rows take the HoverCssClass while the mouse is over them.
    /// </summary>
    [ToolboxData("<{0}:HoverGrid runat=server></{0}:HoverGrid>")]
    public class HoverGrid : DataGrid
    {
        [Category("Appearance"), DefaultValue("hover")]
        public string HoverCssClass
        {
            get { return (string)ViewState["HoverCssClass"] ?? "hover"; }
            set { ViewState["HoverCssClass"] = value; }
        }

        protected override void OnItemCreated(DataGridItemEventArgs e)
        {
            ListItemType type = e.Item.ItemType;
            // Header, footer, pager and edit rows get no hover handlers.
            if (type == ListItemType.Item || type == ListItemType.AlternatingItem || type == ListItemType.SelectedItem)
            {
                // Single quotes are removed because the class name is inserted into a
                // single-quoted script string.
                string css = HoverCssClass.Replace("'", "");
                e.Item.Attributes["onmouseover"] = "this.className+=' " + css + "';";
                // Removes the class together with any preceding whitespace, so "row hover" becomes
                // "row" again.
                e.Item.Attributes["onmouseout"] = "this.className=this.className.replace(/\\s*" + css + "\\b/g,'');";
            }
            base.OnItemCreated(e);
        }
    }
}
