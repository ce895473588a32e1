// Stand-in for Telerik.WebControls.RadMenu, RadMenuItem and RadMenuItemCollection (outside assembly
// Telerik.WebControls), written from the callers in this tree: a plain menu rendered as nested lists.
using System;
using System.Collections.ObjectModel;
using System.ComponentModel;
using System.Web.UI;
using System.Web.UI.WebControls;

namespace Telerik.WebControls
{
    /// <summary>
    /// Sub menus open and close only by a CSS hover rule injected in OnPreRender, keyed on the
    /// RadMenu class, so they close as soon as the pointer leaves. CollapseDelay goes out only as
    /// data-collapse-delay, unlike Telerik, which waits that many milliseconds before closing.
    /// </summary>
    [ParseChildren(true), PersistChildren(false)]
    public class RadMenu : WebControl, INamingContainer
    {
        private readonly RadMenuItemCollection _items;

        public RadMenu() : base(HtmlTextWriterTag.Div)
        {
            _items = new RadMenuItemCollection(this);
        }

        [PersistenceMode(PersistenceMode.InnerProperty)]
        public RadMenuItemCollection Items
        {
            get { return _items; }
        }

        /// <summary>Milliseconds an open sub menu waits before it closes.</summary>
        public int CollapseDelay
        {
            get { return ViewState["CollapseDelay"] == null ? 500 : (int)ViewState["CollapseDelay"]; }
            set { ViewState["CollapseDelay"] = value; }
        }

        protected override void AddAttributesToRender(HtmlTextWriter writer)
        {
            writer.AddAttribute("data-collapse-delay", CollapseDelay.ToString());
            if (CssClass.Length == 0)
                writer.AddAttribute(HtmlTextWriterAttribute.Class, "RadMenu");
            base.AddAttributesToRender(writer);
        }

        protected override void OnPreRender(EventArgs e)
        {
            base.OnPreRender(e);
            if (Page != null)
                Page.ClientScript.RegisterClientScriptBlock(typeof(RadMenu), "style",
                    "<style type=\"text/css\">.RadMenu ul{list-style:none;margin:0;padding:0}.RadMenu li{position:relative}" +
                    ".RadMenu li ul{display:none;position:absolute;z-index:1000}.RadMenu li:hover>ul{display:block}</style>");
        }

        protected override void RenderContents(HtmlTextWriter writer)
        {
            RadMenuItem.RenderList(writer, Items, "rmRootGroup");
        }
    }

    [ParseChildren(true), PersistChildren(false)]
    public class RadMenuItem : Control
    {
        private readonly RadMenuItemCollection _items;

        public RadMenuItem()
        {
            _items = new RadMenuItemCollection(this);
        }

        public RadMenuItem(string text) : this()
        {
            Text = text;
        }

        public string Text { get; set; }

        public string NavigateUrl { get; set; }

        [PersistenceMode(PersistenceMode.InnerProperty)]
        public RadMenuItemCollection Items
        {
            get { return _items; }
        }

        internal static void RenderList(HtmlTextWriter writer, RadMenuItemCollection items, string cssClass)
        {
            if (items.Count == 0)
                return;
            writer.AddAttribute(HtmlTextWriterAttribute.Class, cssClass);
            writer.RenderBeginTag(HtmlTextWriterTag.Ul);
            foreach (RadMenuItem item in items)
                item.RenderControl(writer);
            writer.RenderEndTag();
        }

        protected override void Render(HtmlTextWriter writer)
        {
            writer.AddAttribute(HtmlTextWriterAttribute.Class, "rmItem");
            writer.RenderBeginTag(HtmlTextWriterTag.Li);
            if (!string.IsNullOrEmpty(NavigateUrl))
            {
                writer.AddAttribute(HtmlTextWriterAttribute.Href, ResolveUrl(NavigateUrl));
                writer.RenderBeginTag(HtmlTextWriterTag.A);
            }
            else
                writer.RenderBeginTag(HtmlTextWriterTag.Span);
            foreach (Control child in Controls)
                if (!(child is RadMenuItem))
                    child.RenderControl(writer);
            if (!string.IsNullOrEmpty(Text))
                writer.WriteEncodedText(Text);
            writer.RenderEndTag();
            RenderList(writer, Items, "rmGroup");
            writer.RenderEndTag();
        }
    }

    /// <summary>
    /// The items of a menu or of an item. Items are also child controls of their owner, so that
    /// controls placed in an item take part in the page's life cycle.
    /// </summary>
    public class RadMenuItemCollection : Collection<RadMenuItem>
    {
        private readonly Control _owner;

        public RadMenuItemCollection(Control owner)
        {
            _owner = owner;
        }

        protected override void InsertItem(int index, RadMenuItem item)
        {
            base.InsertItem(index, item);
            _owner.Controls.Add(item);
        }

        protected override void RemoveItem(int index)
        {
            Detach(this[index]);
            base.RemoveItem(index);
        }

        protected override void SetItem(int index, RadMenuItem item)
        {
            Detach(this[index]);
            base.SetItem(index, item);
            _owner.Controls.Add(item);
        }

        protected override void ClearItems()
        {
            foreach (RadMenuItem item in this)
                Detach(item);
            base.ClearItems();
        }

        // An item moved to another owner has already left this owner's controls.
        private void Detach(RadMenuItem item)
        {
            if (item.Parent == _owner)
                _owner.Controls.Remove(item);
        }
    }
}
