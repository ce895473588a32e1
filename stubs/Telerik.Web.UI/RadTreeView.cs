// Stand-in for Telerik.Web.UI.RadTreeView, RadTreeNode, RadTreeNodeCollection,
// RadTreeViewContextMenu, RadMenuItem and RadMenuItemCollection (outside assembly Telerik.Web.UI),
// written from the callers in this tree. The tree renders as nested lists of links; a node's
// attributes go out as HTML attributes, and right-clicking a node opens the first context menu.
using System;
using System.Collections.ObjectModel;
using System.Web.UI;
using System.Web.UI.WebControls;

namespace Telerik.Web.UI
{
    /// <summary>
    /// Renders the tree as nested lists with toggles that work only in the browser, and nothing
    /// posts back. Node clicks and context menu choices raise no server event here, unlike Telerik,
    /// whose tree raises NodeClick and ContextMenuItemClick.
    /// </summary>
    [ParseChildren(true), PersistChildren(false)]
    public class RadTreeView : WebControl
    {
        private readonly RadTreeNodeCollection _nodes = new RadTreeNodeCollection();
        private readonly Collection<RadTreeViewContextMenu> _contextMenus = new Collection<RadTreeViewContextMenu>();

        public RadTreeView() : base(HtmlTextWriterTag.Div)
        {
        }

        [PersistenceMode(PersistenceMode.InnerProperty)]
        public RadTreeNodeCollection Nodes
        {
            get { return _nodes; }
        }

        [PersistenceMode(PersistenceMode.InnerProperty)]
        public Collection<RadTreeViewContextMenu> ContextMenus
        {
            get { return _contextMenus; }
        }

        protected override void AddAttributesToRender(HtmlTextWriter writer)
        {
            writer.AddAttribute(HtmlTextWriterAttribute.Class, "RadTreeView " + CssClass);
            writer.AddAttribute(HtmlTextWriterAttribute.Id, ClientID);
            ControlStyle.AddAttributesToRender(writer, this);
        }

        protected override void RenderContents(HtmlTextWriter writer)
        {
            // Only the first context menu is ever rendered, and every node opens it, whereas
            // Telerik lets each node pick one of several menus by its ContextMenuID.
            string menuId = _contextMenus.Count == 0 ? null : ClientID + "_menu";
            RenderNodes(writer, _nodes, true, menuId);
            if (menuId == null)
                return;
            writer.AddAttribute(HtmlTextWriterAttribute.Id, menuId);
            writer.AddAttribute(HtmlTextWriterAttribute.Class, "RadMenu_Context");
            writer.AddStyleAttribute("display", "none");
            writer.AddStyleAttribute("position", "absolute");
            writer.AddStyleAttribute("z-index", "1000");
            writer.RenderBeginTag(HtmlTextWriterTag.Ul);
            foreach (RadMenuItem item in _contextMenus[0].Items)
            {
                writer.RenderBeginTag(HtmlTextWriterTag.Li);
                writer.AddAttribute(HtmlTextWriterAttribute.Href, string.IsNullOrEmpty(item.NavigateUrl) ? "#" : ResolveUrl(item.NavigateUrl));
                writer.AddAttribute("data-value", item.Value ?? item.Text);
                writer.RenderBeginTag(HtmlTextWriterTag.A);
                writer.WriteEncodedText(item.Text ?? "");
                writer.RenderEndTag();
                writer.RenderEndTag();
            }
            writer.RenderEndTag();
            writer.Write("<script type=\"text/javascript\">document.addEventListener('click',function(){document.getElementById('" + menuId + "').style.display='none';});</script>");
        }

        private void RenderNodes(HtmlTextWriter writer, RadTreeNodeCollection nodes, bool visible, string menuId)
        {
            if (nodes.Count == 0)
                return;
            if (!visible)
                writer.AddStyleAttribute("display", "none");
            writer.RenderBeginTag(HtmlTextWriterTag.Ul);
            foreach (RadTreeNode node in nodes)
            {
                writer.AddAttribute(HtmlTextWriterAttribute.Class, "rtLI");
                writer.RenderBeginTag(HtmlTextWriterTag.Li);
                if (node.Nodes.Count > 0)
                {
                    writer.AddAttribute(HtmlTextWriterAttribute.Class, "rtToggle");
                    writer.AddAttribute(HtmlTextWriterAttribute.Onclick, "var u=this.parentNode.querySelector('ul');u.style.display=u.style.display=='none'?'':'none';this.innerHTML=u.style.display=='none'?'+':'-';");
                    writer.RenderBeginTag(HtmlTextWriterTag.Span);
                    writer.Write(node.Expanded ? "-" : "+");
                    writer.RenderEndTag();
                }
                foreach (string key in node.Attributes.Keys)
                    writer.AddAttribute(key, node.Attributes[key]);
                if (node.Value != null)
                    writer.AddAttribute("data-value", node.Value);
                if (menuId != null)
                    writer.AddAttribute("oncontextmenu", "var m=document.getElementById('" + menuId + "');m.style.left=event.pageX+'px';m.style.top=event.pageY+'px';m.style.display='block';return false;");
                writer.AddAttribute(HtmlTextWriterAttribute.Class, "rtIn");
                if (!string.IsNullOrEmpty(node.NavigateUrl))
                    writer.AddAttribute(HtmlTextWriterAttribute.Href, ResolveUrl(node.NavigateUrl));
                writer.RenderBeginTag(HtmlTextWriterTag.A);
                if (!string.IsNullOrEmpty(node.ImageUrl))
                {
                    writer.AddAttribute(HtmlTextWriterAttribute.Src, ResolveUrl(node.ImageUrl));
                    writer.AddAttribute(HtmlTextWriterAttribute.Alt, "");
                    writer.RenderBeginTag(HtmlTextWriterTag.Img);
                    writer.RenderEndTag();
                }
                writer.WriteEncodedText(node.Text ?? "");
                writer.RenderEndTag();
                RenderNodes(writer, node.Nodes, node.Expanded, menuId);
                writer.RenderEndTag();
            }
            writer.RenderEndTag();
        }
    }

    public class RadTreeNode
    {
        private readonly RadTreeNodeCollection _nodes = new RadTreeNodeCollection();
        private readonly AttributeCollection _attributes = new AttributeCollection(new StateBag(true));

        public RadTreeNode()
        {
        }

        public RadTreeNode(string text, string value, string navigateUrl)
        {
            Text = text;
            Value = value;
            NavigateUrl = navigateUrl;
        }

        public string Text { get; set; }

        public string Value { get; set; }

        public string NavigateUrl { get; set; }

        public string ImageUrl { get; set; }

        public bool Expanded { get; set; }

        /// <summary>Rendered as attributes of the node's link, for client script to read.</summary>
        public AttributeCollection Attributes
        {
            get { return _attributes; }
        }

        [PersistenceMode(PersistenceMode.InnerProperty)]
        public RadTreeNodeCollection Nodes
        {
            get { return _nodes; }
        }
    }

    public class RadTreeNodeCollection : Collection<RadTreeNode>
    {
    }

    [ParseChildren(true), PersistChildren(false)]
    public class RadTreeViewContextMenu
    {
        private readonly RadMenuItemCollection _items = new RadMenuItemCollection();

        [PersistenceMode(PersistenceMode.InnerProperty)]
        public RadMenuItemCollection Items
        {
            get { return _items; }
        }
    }

    public class RadMenuItem
    {
        public RadMenuItem()
        {
        }

        public RadMenuItem(string text)
        {
            Text = text;
        }

        public string Text { get; set; }

        public string Value { get; set; }

        public string NavigateUrl { get; set; }
    }

    public class RadMenuItemCollection : Collection<RadMenuItem>
    {
    }
}
