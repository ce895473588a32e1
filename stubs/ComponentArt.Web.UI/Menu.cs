// Stand-in for ComponentArt.Web.UI.Menu, MenuItem, MenuItemCollection, ItemLook, MenuItemEventArgs
// and the menu enumerations (outside assembly ComponentArt.Web.UI), written from the callers in this
// tree. The menu renders as nested lists; an item links to its NavigateUrl, runs its
// ClientSideCommand, or posts back and raises ItemSelected. LoadXml reads nested <item> elements
// whose attributes set Text, ID, NavigateUrl, ClientSideCommand and LookId; all attributes are also
// kept in the item's Attributes.
using System;
using System.Collections.ObjectModel;
using System.Web.UI;
using System.Web.UI.WebControls;
using System.Xml;

namespace ComponentArt.Web.UI
{
    public enum SlideType
    {
        None
    }

    public enum TransitionType
    {
        None,
        DropOut
    }

    public enum GroupOrientation
    {
        Vertical,
        Horizontal
    }

    public enum ContextMenuType
    {
        None,
        ControlContextMenu
    }

    public class ItemLook
    {
        public string LookId { get; set; }

        public string CssClass { get; set; }

        public string HoverCssClass { get; set; }

        public string ActiveCssClass { get; set; }

        public string ImageUrl { get; set; }

        public string LeftIconUrl { get; set; }

        public string RightIconUrl { get; set; }

        public int LabelPaddingLeft { get; set; }

        public int LabelPaddingRight { get; set; }
    }

    public class MenuItemEventArgs : EventArgs
    {
        public MenuItemEventArgs(MenuItem item)
        {
            Item = item;
        }

        public MenuItem Item { get; private set; }
    }

    public class MenuItem
    {
        private readonly MenuItemCollection _items;
        private readonly AttributeCollection _attributes = new AttributeCollection(new StateBag(true));
        private readonly ItemLook _look = new ItemLook();

        public MenuItem()
        {
            _items = new MenuItemCollection(this);
            Text = "";
            Visible = true;
            Enabled = true;
            TextWrap = true;
        }

        public string ID { get; set; }

        public string Text { get; set; }

        public string NavigateUrl { get; set; }

        public string ClientSideCommand { get; set; }

        public bool AutoPostBackOnSelect { get; set; }

        public bool TextWrap { get; set; }

        public bool Visible { get; set; }

        public bool Enabled { get; set; }

        public string CssClass { get; set; }

        /// <summary>The menu's ItemLook whose LookId this is; the item's own Look goes over it.</summary>
        public string LookId { get; set; }

        public ItemLook Look
        {
            get { return _look; }
        }

        public AttributeCollection Attributes
        {
            get { return _attributes; }
        }

        public MenuItemCollection Items
        {
            get { return _items; }
        }

        public MenuItem ParentItem { get; internal set; }
    }

    public class MenuItemCollection : Collection<MenuItem>
    {
        private readonly MenuItem _owner;

        public MenuItemCollection(MenuItem owner)
        {
            _owner = owner;
        }

        protected override void InsertItem(int index, MenuItem item)
        {
            item.ParentItem = _owner;
            base.InsertItem(index, item);
        }

        protected override void SetItem(int index, MenuItem item)
        {
            item.ParentItem = _owner;
            base.SetItem(index, item);
        }
    }

    public class Menu : WebControl, IPostBackEventHandler
    {
        public delegate void ItemSelectedEventHandler(object sender, MenuItemEventArgs e);

        public event ItemSelectedEventHandler ItemSelected;

        private readonly MenuItemCollection _items = new MenuItemCollection(null);
        private readonly Collection<ItemLook> _itemLooks = new Collection<ItemLook>();
        private readonly ItemLook _defaultItemLook = new ItemLook();

        public Menu() : base(HtmlTextWriterTag.Div)
        {
        }

        public MenuItemCollection Items
        {
            get { return _items; }
        }

        public Collection<ItemLook> ItemLooks
        {
            get { return _itemLooks; }
        }

        public ItemLook DefaultItemLook
        {
            get { return _defaultItemLook; }
        }

        public string DefaultItemLookId { get; set; }

        public string DefaultGroupCssClass { get; set; }

        /// <summary>Put before item URLs that are relative.</summary>
        public string BaseUrl { get; set; }

        /// <summary>Put before item image URLs that are relative.</summary>
        public string ImagesBaseUrl { get; set; }

        public GroupOrientation Orientation { get; set; }

        /// <summary>
        /// TopGroupItemSpacing is stored but never read when rendering, so top-level items get no
        /// extra gap in this stub, unlike ComponentArt, where it sets the spacing between top group
        /// items.
        /// </summary>
        public int TopGroupItemSpacing { get; set; }

        /// <summary>Set to other than None, the menu is rendered hidden, for client script to show.</summary>
        public ContextMenuType ContextMenu { get; set; }

        /// <summary>
        /// ContextControlId is stored but never read, so the hidden context menu is tied to no
        /// control in this stub, unlike ComponentArt, which opens it from the control with this ID.
        /// </summary>
        public string ContextControlId { get; set; }

        // Settings of the maker's client script, which is not used here.
        public string ClientScriptLocation { get; set; }

        public int ExpandDelay { get; set; }

        public int CollapseDelay { get; set; }

        public int CollapseDuration { get; set; }

        public SlideType CollapseSlide { get; set; }

        public TransitionType CollapseTransition { get; set; }

        public void LoadXml(string xml)
        {
            XmlDocument doc = new XmlDocument();
            doc.LoadXml(xml);
            Items.Clear();
            LoadItems(doc.DocumentElement, Items);
        }

        private static void LoadItems(XmlElement parent, MenuItemCollection items)
        {
            foreach (XmlNode node in parent.ChildNodes)
            {
                XmlElement element = node as XmlElement;
                if (element == null || element.Name != "item")
                    continue;
                MenuItem item = new MenuItem();
                foreach (XmlAttribute attribute in element.Attributes)
                    item.Attributes[attribute.Name] = attribute.Value;
                item.ID = element.GetAttribute("ID");
                item.Text = element.GetAttribute("Text");
                item.NavigateUrl = element.GetAttribute("NavigateUrl");
                item.ClientSideCommand = element.GetAttribute("ClientSideCommand");
                item.LookId = element.GetAttribute("LookId");
                item.AutoPostBackOnSelect = element.GetAttribute("AutoPostBackOnSelect") == "true";
                items.Add(item);
                LoadItems(element, item.Items);
            }
        }

        public void RaisePostBackEvent(string eventArgument)
        {
            MenuItem item = null;
            MenuItemCollection items = Items;
            foreach (string index in eventArgument.Split('.'))
            {
                item = items[int.Parse(index)];
                items = item.Items;
            }
            if (item != null && ItemSelected != null)
                ItemSelected(this, new MenuItemEventArgs(item));
        }

        protected override void AddAttributesToRender(HtmlTextWriter writer)
        {
            writer.AddAttribute(HtmlTextWriterAttribute.Id, ClientID);
            if (ContextMenu != ContextMenuType.None)
                writer.AddStyleAttribute(HtmlTextWriterStyle.Display, "none");
            writer.AddAttribute(HtmlTextWriterAttribute.Class, CssClass);
            ControlStyle.AddAttributesToRender(writer, this);
        }

        protected override void OnPreRender(EventArgs e)
        {
            base.OnPreRender(e);
            Page.ClientScript.RegisterClientScriptBlock(typeof(Menu), "style",
                "<style type=\"text/css\">.caMenu,.caMenu ul{list-style:none;margin:0;padding:0}.caMenu li{position:relative}" +
                ".caMenu.caHorizontal>li{display:inline-block}.caMenu li ul{display:none;position:absolute;z-index:1000}" +
                ".caMenu li:hover>ul{display:block}</style>");
        }

        protected override void RenderContents(HtmlTextWriter writer)
        {
            RenderGroup(writer, Items, "", "caMenu " + (Orientation == GroupOrientation.Horizontal ? "caHorizontal" : "caVertical"));
        }

        private void RenderGroup(HtmlTextWriter writer, MenuItemCollection items, string path, string cssClass)
        {
            writer.AddAttribute(HtmlTextWriterAttribute.Class, cssClass);
            writer.RenderBeginTag(HtmlTextWriterTag.Ul);
            for (int i = 0; i < items.Count; i++)
            {
                MenuItem item = items[i];
                if (!item.Visible)
                    continue;
                ItemLook look = FindLook(item.LookId ?? DefaultItemLookId);
                string css = item.Look.CssClass ?? look.CssClass ?? item.CssClass ?? "";
                string hover = item.Look.HoverCssClass ?? look.HoverCssClass ?? css;
                writer.AddAttribute(HtmlTextWriterAttribute.Class, css);
                writer.AddAttribute("onmouseover", "this.className='" + hover + "';");
                writer.AddAttribute("onmouseout", "this.className='" + css + "';");
                if (!item.TextWrap)
                    writer.AddStyleAttribute(HtmlTextWriterStyle.WhiteSpace, "nowrap");
                writer.RenderBeginTag(HtmlTextWriterTag.Li);
                RenderLink(writer, item, look, path + i);
                if (item.Items.Count > 0)
                    RenderGroup(writer, item.Items, path + i + ".", DefaultGroupCssClass ?? "");
                writer.RenderEndTag();
            }
            writer.RenderEndTag();
        }

        private void RenderLink(HtmlTextWriter writer, MenuItem item, ItemLook look, string path)
        {
            if (item.Enabled)
            {
                if (item.AutoPostBackOnSelect)
                    writer.AddAttribute(HtmlTextWriterAttribute.Href, "javascript:" + Page.ClientScript.GetPostBackEventReference(this, path));
                else if (!string.IsNullOrEmpty(item.NavigateUrl))
                    writer.AddAttribute(HtmlTextWriterAttribute.Href, Url(BaseUrl, item.NavigateUrl));
                else
                    writer.AddAttribute(HtmlTextWriterAttribute.Href, "#");
                if (!string.IsNullOrEmpty(item.ClientSideCommand))
                    writer.AddAttribute(HtmlTextWriterAttribute.Onclick, item.ClientSideCommand + ";return false;");
            }
            int left = item.Look.LabelPaddingLeft != 0 ? item.Look.LabelPaddingLeft : look.LabelPaddingLeft;
            int right = item.Look.LabelPaddingRight != 0 ? item.Look.LabelPaddingRight : look.LabelPaddingRight;
            if (left != 0 || right != 0)
                writer.AddStyleAttribute("padding", "0 " + right + "px 0 " + left + "px");
            writer.RenderBeginTag(item.Enabled ? HtmlTextWriterTag.A : HtmlTextWriterTag.Span);
            RenderImage(writer, item.Look.LeftIconUrl ?? look.LeftIconUrl);
            string image = item.Look.ImageUrl ?? look.ImageUrl;
            if (image != null && item.Text.Length == 0)
                RenderImage(writer, image);
            else
                writer.Write(item.Text);
            RenderImage(writer, item.Look.RightIconUrl ?? look.RightIconUrl);
            writer.RenderEndTag();
        }

        private void RenderImage(HtmlTextWriter writer, string url)
        {
            if (string.IsNullOrEmpty(url))
                return;
            writer.AddAttribute(HtmlTextWriterAttribute.Src, Url(ImagesBaseUrl, url));
            writer.AddAttribute(HtmlTextWriterAttribute.Alt, "");
            writer.RenderBeginTag(HtmlTextWriterTag.Img);
            writer.RenderEndTag();
        }

        private ItemLook FindLook(string lookId)
        {
            foreach (ItemLook look in _itemLooks)
                if (look.LookId == lookId)
                    return look;
            return _defaultItemLook;
        }

        private string Url(string baseUrl, string url)
        {
            if (url.StartsWith("~") || url.StartsWith("/") || url.Contains(":") || string.IsNullOrEmpty(baseUrl))
                return ResolveUrl(url);
            return baseUrl.TrimEnd('/') + "/" + url;
        }
    }
}
