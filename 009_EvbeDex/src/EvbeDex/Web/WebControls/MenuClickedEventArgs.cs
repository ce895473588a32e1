using System;

namespace EvbeDex.Web.WebControls
{
    /// <summary>
    /// Carries the menu item that was clicked.
    /// </summary>
    public class MenuClickedEventArgs : EventArgs
    {
        public MenuClickedEventArgs(MenuItem clickedItem)
        {
            ClickedItem = clickedItem;
        }

        public MenuItem ClickedItem { get; private set; }
    }
}
