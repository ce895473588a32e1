using System;
using System.Collections.Generic;
using System.Linq;
using System.Web;
using System.Web.UI;
using System.Web.UI.WebControls;

using EvbeDex.Common;

namespace EvbeDex.Web.WebControls
{
    /// <summary>
    /// Context menu of a grid: right-clicking a row checks that row's check box and opens a menu
    /// that repeats the given menu bar items. A click on an entry posts back to this control,
    /// which raises the item's Click and the handler given to CreateContext.
    /// </summary>
    [ToolboxData("<{0}:MenuContext runat=server />")]
    public class MenuContext : WebControl, IPostBackEventHandler
    {
        internal const string ContextScript =
            "window.EvbeDexContextMenu=window.EvbeDexContextMenu||function(gridId,menuId){" +
            "var grid=document.getElementById(gridId),menu=document.getElementById(menuId);if(!grid||!menu)return;" +
            "grid.addEventListener('contextmenu',function(e){var row=e.target.closest?e.target.closest('tr'):null;" +
            "var cb=row?row.querySelector('input[type=checkbox]'):null;if(cb&&!cb.checked)cb.click();" +
            "menu.style.position='fixed';menu.style.left=e.clientX+'px';menu.style.top=e.clientY+'px';menu.style.display='block';e.preventDefault();});" +
            "document.addEventListener('click',function(){menu.style.display='none';});};";

        private readonly List<MenuItem> _items = new List<MenuItem>();
        private Control _grid;
        private EventHandler<MenuClickedEventArgs> _clickHandler;

        public MenuContext() : base(HtmlTextWriterTag.Ul)
        {
        }

        /// <summary>
        /// Attaches the menu to grid with the given MenuItems (other objects are left out); called
        /// on every request, before postback events are raised.
        /// </summary>
        public void CreateContext(Control grid, EventHandler<MenuClickedEventArgs> clickHandler, params object[] items)
        {
            _grid = grid;
            _clickHandler = clickHandler;
            _items.Clear();
            _items.AddRange(items.OfType<MenuItem>());
        }

        /// <summary>
        /// Registers the script that opens the menu with id menuClientID on right-clicks in the
        /// element with id gridClientID.
        /// </summary>
        internal static void RegisterContextScript(Control owner, string gridClientID, string menuClientID)
        {
            ClientScriptProxy.Current.RegisterStartupScript(owner, typeof(MenuContext), "EvbeDexContextMenu", ContextScript, true);
            ClientScriptProxy.Current.RegisterStartupScript(owner, typeof(MenuContext), menuClientID,
                "EvbeDexContextMenu('" + HttpUtility.JavaScriptStringEncode(gridClientID) + "','" + HttpUtility.JavaScriptStringEncode(menuClientID) + "');", true);
        }

        protected override void OnPreRender(EventArgs e)
        {
            base.OnPreRender(e);
            if (_grid != null)
                RegisterContextScript(this, _grid.ClientID, ClientID);
        }

        protected override void AddAttributesToRender(HtmlTextWriter writer)
        {
            writer.AddAttribute(HtmlTextWriterAttribute.Id, ClientID);
            writer.AddAttribute(HtmlTextWriterAttribute.Class, ("MenuContext " + CssClass).Trim());
            writer.AddStyleAttribute(HtmlTextWriterStyle.Display, "none");
        }

        protected override void RenderContents(HtmlTextWriter writer)
        {
            foreach (MenuItem item in _items.Where(m => m.Visible))
                item.RenderEntry(writer, this, null);
        }

        /// <summary>
        /// The argument is the unique ID of the clicked item or one of its sub items.
        /// </summary>
        public void RaisePostBackEvent(string eventArgument)
        {
            MenuItem item = _items.Concat(_items.SelectMany(m => m.AllItems())).FirstOrDefault(m => m.UniqueID == eventArgument);
            if (item == null)
                return;
            item.OnClick(EventArgs.Empty);
            if (_clickHandler != null)
                _clickHandler(this, new MenuClickedEventArgs(item));
        }
    }
}
