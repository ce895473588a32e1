using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Web;
using System.Web.UI;
using System.Web.UI.WebControls;
using EvbeDex.Common;

namespace EvbeDex.HyperControls
{
    /// <summary>
    /// Client-side options of a HyperTreeView: names of script functions called with the node's
    /// list element.
    /// </summary>
    public class HyperTreeViewOptions
    {
        /// <summary>
        /// Called when a node without a ClientSideCommand is clicked
        /// </summary>
        public string Clicked = string.Empty;
        /// <summary>
        /// Called when an ExpandOnDemand node with no children is opened
        /// </summary>
        public string LoadOnDemand = string.Empty;
    }

    /// <summary>
    /// A tree of nodes rendered as nested lists. Nodes are declared in the markup or added in
    /// code on each request; they are not kept in view state.
    /// </summary>
    [ParseChildren(true, "Nodes"), PersistChildren(false)]
    [ToolboxData("<{0}:HyperTreeView runat=\"server\"></{0}:HyperTreeView>")]
    public class HyperTreeView : WebControl
    {
        private HyperTreeViewNodeCollection _nodes = new HyperTreeViewNodeCollection();
        public HyperTreeViewOptions Options = new HyperTreeViewOptions();

        [PersistenceMode(PersistenceMode.InnerDefaultProperty)]
        public HyperTreeViewNodeCollection Nodes
        {
            get { return _nodes; }
        }

        /// <summary>
        /// Folder that the nodes' ImageName is taken from; by default the skin's 16x16 icons
        /// </summary>
        [Bindable(true), DefaultValue(""), Category("Appearance")]
        public string ImagesBaseUrl
        {
            get { return (string)ViewState["ImagesBaseUrl"] ?? (Page == null ? string.Empty : EvbeDex.Web.WebPath.VirtualSkinPath + (string.IsNullOrEmpty(Page.Theme) ? "Default" : Page.Theme) + "/Images/16x16/"); }
            set { ViewState["ImagesBaseUrl"] = value; }
        }

        protected override HtmlTextWriterTag TagKey
        {
            get { return HtmlTextWriterTag.Div; }
        }

        protected override void OnPreRender(EventArgs e)
        {
            base.OnPreRender(e);
            ClientScriptProxy.Current.RegisterClientScriptResource(this, typeof(HyperGrid), "EvbeDex.HyperControls.HyperTreeView.js");
        }

        protected override void AddAttributesToRender(HtmlTextWriter writer)
        {
            if (ID == null)
                writer.AddAttribute(HtmlTextWriterAttribute.Id, ClientID);
            if (CssClass.Length == 0)
                writer.AddAttribute(HtmlTextWriterAttribute.Class, "HyperTreeView");
            base.AddAttributesToRender(writer);
            if (Options.Clicked.Length > 0)
                writer.AddAttribute("data-clicked", Options.Clicked);
            if (Options.LoadOnDemand.Length > 0)
                writer.AddAttribute("data-loadondemand", Options.LoadOnDemand);
        }

        protected override void RenderContents(HtmlTextWriter writer)
        {
            RenderNodes(writer, Nodes);
        }

        private void RenderNodes(HtmlTextWriter writer, HyperTreeViewNodeCollection nodes)
        {
            writer.Write("<ul>");
            foreach (HyperTreeViewNode node in nodes)
            {
                if (!node.Visible)
                    continue;
                bool parent = node.Nodes.Count > 0 || node.ExpandOnDemand;
                writer.Write("<li class=\"{0}\"", !parent ? "leaf" : node.Expanded ? "expanded" : "collapsed");
                if (!string.IsNullOrEmpty(node.ID))
                    writer.Write(" id=\"{0}_{1}\"", ClientID, HttpUtility.HtmlAttributeEncode(node.ID));
                if (node.Value.Length > 0)
                    writer.Write(" data-value=\"{0}\"", HttpUtility.HtmlAttributeEncode(node.Value));
                if (node.ExpandOnDemand && node.Nodes.Count == 0)
                    writer.Write(" data-ondemand=\"true\"");
                if (node.ShowLoadingIndicator)
                    writer.Write(" data-loading=\"true\"");
                foreach (KeyValuePair<string, string> attribute in node.Attributes)
                    writer.Write(" {0}=\"{1}\"", HttpUtility.HtmlAttributeEncode(attribute.Key), HttpUtility.HtmlAttributeEncode(attribute.Value));
                writer.Write(">");
                writer.Write("<span class=\"toggle\" onclick=\"HyperTreeToggle(this.parentNode);\"></span>");
                writer.Write("<a href=\"{0}\" onclick=\"return HyperTreeClick(this.parentNode, event);\">", node.NavigateUrl.Length > 0 ? HttpUtility.HtmlAttributeEncode(ResolveUrl(node.NavigateUrl)) : "#");
                if (node.SpriteClass.Length > 0)
                    writer.Write("<i class=\"{0}\"></i>", HttpUtility.HtmlAttributeEncode(node.SpriteClass));
                else if (node.ImageName.Length > 0)
                    writer.Write("<img src=\"{0}{1}\" alt=\"\" />", HttpUtility.HtmlAttributeEncode(ImagesBaseUrl), HttpUtility.HtmlAttributeEncode(node.ImageName));
                writer.Write("<span class=\"text\">{0}</span></a>", node.Text);
                if (node.Nodes.Count > 0)
                    RenderNodes(writer, node.Nodes);
                writer.Write("</li>");
            }
            writer.Write("</ul>");
        }
    }

    /// <summary>
    /// A node of a HyperTreeView. Text is written as it is, so callers encode it. Other attributes
    /// written on the node in the markup, and those in Attributes, go onto its list element for
    /// client script; ClientSideCommand is one of them, run when the node is clicked.
    /// </summary>
    [ParseChildren(true, "Nodes")]
    public class HyperTreeViewNode : IAttributeAccessor
    {
        private HyperTreeViewNodeCollection _nodes = new HyperTreeViewNodeCollection();
        private Dictionary<string, string> _attributes = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase);

        public string ID { get; set; }
        public string Text = string.Empty;
        public string Value = string.Empty;
        public string NavigateUrl = string.Empty;
        public string ImageName = string.Empty;
        public string SpriteClass = string.Empty;
        public bool Expanded = false;
        public bool ExpandOnDemand = false;
        public bool ShowLoadingIndicator = true;
        public bool Visible = true;

        [PersistenceMode(PersistenceMode.InnerDefaultProperty)]
        public HyperTreeViewNodeCollection Nodes
        {
            get { return _nodes; }
        }

        public Dictionary<string, string> Attributes
        {
            get { return _attributes; }
        }

        public string ClientSideCommand
        {
            get { string s; return _attributes.TryGetValue("ClientSideCommand", out s) ? s : string.Empty; }
            set { _attributes["ClientSideCommand"] = value; }
        }

        string IAttributeAccessor.GetAttribute(string key)
        {
            string s;
            return _attributes.TryGetValue(key, out s) ? s : null;
        }

        void IAttributeAccessor.SetAttribute(string key, string value)
        {
            _attributes[key] = value;
        }
    }

    /// <summary>
    /// The child nodes of a tree or a node
    /// </summary>
    public class HyperTreeViewNodeCollection : List<HyperTreeViewNode>
    {
        /// <summary>
        /// The first node in tree order, at any depth, whose Value matches; null when none does.
        /// </summary>
        public HyperTreeViewNode FindNodeByValue(string value)
        {
            foreach (HyperTreeViewNode node in this)
            {
                if (node.Value == value)
                    return node;
                HyperTreeViewNode found = node.Nodes.FindNodeByValue(value);
                if (found != null)
                    return found;
            }
            return null;
        }

        /// <summary>
        /// Removes the node wherever it sits below this collection
        /// </summary>
        public new bool Remove(HyperTreeViewNode node)
        {
            if (base.Remove(node))
                return true;
            foreach (HyperTreeViewNode child in this)
                if (child.Nodes.Remove(node))
                    return true;
            return false;
        }
    }
}
