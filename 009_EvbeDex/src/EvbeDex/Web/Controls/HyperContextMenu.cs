using System;
using System.Collections;
using System.Collections.Generic;
using System.Reflection;
using System.Web.UI;
using System.Web.UI.WebControls;

using EvbeDex.Web.WebControls;
using MenuItem = EvbeDex.Web.WebControls.MenuItem;

namespace EvbeDex.Web.Controls
{
    /// <summary>
    /// Context menu of a hyper grid that repeats the page's button bar: right-clicking a row
    /// checks it and opens a menu whose entries do what the given ButtonBarIcons do. A menu
    /// control given among the items contributes one entry per item of its Items (Text and
    /// Value), each posting back to that control with the item's Value, so its own Clicked
    /// handler runs; clickHandler, the same handler as the page wires it on that menu, is
    /// therefore not called again here.
    /// </summary>
    [ToolboxData("<{0}:HyperContextMenu runat=server />")]
    public class HyperContextMenu : WebControl
    {
        private readonly List<object> _items = new List<object>();
        private Control _grid;

        public HyperContextMenu() : base(HtmlTextWriterTag.Ul)
        {
        }

        /// <summary>
        /// Attaches the menu to grid; called on every request.
        /// </summary>
        public void CreateHyperMenu(Control grid, Delegate clickHandler, params object[] items)
        {
            _grid = grid;
            _items.Clear();
            _items.AddRange(items);
        }

        protected override void OnPreRender(EventArgs e)
        {
            base.OnPreRender(e);
            if (_grid != null)
                MenuContext.RegisterContextScript(this, _grid.ClientID, ClientID);
        }

        protected override void AddAttributesToRender(HtmlTextWriter writer)
        {
            writer.AddAttribute(HtmlTextWriterAttribute.Id, ClientID);
            writer.AddAttribute(HtmlTextWriterAttribute.Class, ("HyperContextMenu " + CssClass).Trim());
            writer.AddStyleAttribute(HtmlTextWriterStyle.Display, "none");
        }

        protected override void RenderContents(HtmlTextWriter writer)
        {
            foreach (object item in _items)
            {
                ButtonBarIcon icon = item as ButtonBarIcon;
                Control control = item as Control;
                if (control == null || !control.Visible)
                    continue;
                if (icon != null)
                    RenderEntry(writer, icon.DisplayText, icon.GetJavascriptCommand());
                else if (control is MenuItem)
                    ((MenuItem)control).RenderEntry(writer, ((MenuItem)control).OwnerBar, null);
                else if (control is IPostBackEventHandler)
                    RenderMenuItems(writer, control);
            }
        }

        private void RenderMenuItems(HtmlTextWriter writer, Control menu)
        {
            PropertyInfo itemsProperty = menu.GetType().GetProperty("Items");
            IEnumerable items = itemsProperty == null ? null : itemsProperty.GetValue(menu, null) as IEnumerable;
            if (items == null)
                return;
            foreach (object item in items)
            {
                string text = GetString(item, "Text");
                string value = GetString(item, "Value");
                RenderEntry(writer, text, "function(){" + Page.ClientScript.GetPostBackEventReference(menu, value) + ";}");
            }
        }

        private static string GetString(object item, string name)
        {
            PropertyInfo property = item.GetType().GetProperty(name);
            object value = property == null ? null : property.GetValue(item, null);
            return value == null ? string.Empty : value.ToString();
        }

        private static void RenderEntry(HtmlTextWriter writer, string text, string command)
        {
            writer.RenderBeginTag(HtmlTextWriterTag.Li);
            writer.AddAttribute(HtmlTextWriterAttribute.Href, "javascript:void(0);");
            writer.AddAttribute(HtmlTextWriterAttribute.Onclick, "(" + command + ")();return false;");
            writer.RenderBeginTag(HtmlTextWriterTag.A);
            writer.WriteEncodedText(text);
            writer.RenderEndTag();
            writer.RenderEndTag();
        }
    }
}
