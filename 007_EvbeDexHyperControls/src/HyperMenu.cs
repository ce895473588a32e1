using EvbeDex.Web.WebControls;

namespace EvbeDex.HyperControls
{
    /// <summary>
    /// Handler of a menu's Clicked event, as the grid pages wire it on their menus and context menus
    /// </summary>
    public delegate void MenuClickedEventHandler(object sender, MenuClickedEventArgs args);

    /// <summary>
    /// A menu entry made from its text and value
    /// </summary>
    public class HyperMenuItem : MenuItem
    {
        public HyperMenuItem(string text, string value)
        {
            Text = text;
            Value = value;
        }
    }
}
