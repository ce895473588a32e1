// Stand-in for ComponentArt.Web.UI.TreeView, TreeViewNode and TreeViewNodeCollection (outside
// assembly ComponentArt.Web.UI), written from the callers in this tree. Nodes render as nested lists;
// clicking a node runs its ClientSideCommand; a node with a ContentCallbackUrl loads its children on
// expanding from that URL, which answers <items><item Text= ClientSideCommand= ContentCallbackUrl=
// ImageUrl= ImageWidth= ImageHeight= /></items> as the callers write it.
using System.Collections.ObjectModel;
using System.Web.UI;
using System.Web.UI.WebControls;

namespace ComponentArt.Web.UI
{
    public class TreeViewNode
    {
        private readonly TreeViewNodeCollection _nodes = new TreeViewNodeCollection();

        /// <summary>HTML shown for the node.</summary>
        public string Text { get; set; }

        public string ClientSideCommand { get; set; }

        public string ContentCallbackUrl { get; set; }

        public TreeViewNodeCollection Nodes
        {
            get { return _nodes; }
        }
    }

    public class TreeViewNodeCollection : Collection<TreeViewNode>
    {
    }

    public class TreeView : WebControl
    {
        private const string Script =
            "function caTreeSign(s,open){var t=s.parentNode.closest('.caTree');var img=t.getAttribute(open?'data-collapse':'data-expand');" +
            "if(img){s.innerHTML='';var i=document.createElement('img');i.src=img;s.appendChild(i);}else s.textContent=open?'-':'+';}" +
            "function caTreeItem(t,e){var li=document.createElement('li');var url=e.getAttribute('ContentCallbackUrl');" +
            "if(url){var s=document.createElement('span');s.className='caToggle';s.onclick=function(){caTreeExpand(this,url);};li.appendChild(s);caTreeSign(s,false);}" +
            "var a=document.createElement('a');a.href='#';var cmd=e.getAttribute('ClientSideCommand');a.onclick=function(){if(cmd)eval(cmd);return false;};" +
            "var img=e.getAttribute('ImageUrl')||t.getAttribute(url?'data-parent':'data-leaf');if(img){var i=document.createElement('img');i.src=img;" +
            "if(e.getAttribute('ImageWidth'))i.width=e.getAttribute('ImageWidth');if(e.getAttribute('ImageHeight'))i.height=e.getAttribute('ImageHeight');a.appendChild(i);}" +
            "a.appendChild(document.createTextNode(' '+(e.getAttribute('Text')||'')));li.appendChild(a);return li;}" +
            "function caTreeExpand(s,url){var li=s.parentNode;var ul=li.querySelector('ul');" +
            "if(ul){var open=ul.style.display=='none';ul.style.display=open?'':'none';caTreeSign(s,open);return;}" +
            "ul=document.createElement('ul');li.appendChild(ul);caTreeSign(s,true);var t=li.closest('.caTree');var r=new XMLHttpRequest();r.open('GET',url);" +
            "r.onload=function(){var x=r.responseXML;if(!x)return;var items=x.documentElement.children;for(var k=0;k<items.length;k++)ul.appendChild(caTreeItem(t,items[k]));};r.send();}";

        private readonly TreeViewNodeCollection _nodes = new TreeViewNodeCollection();

        public TreeView() : base(HtmlTextWriterTag.Div)
        {
        }

        public TreeViewNodeCollection Nodes
        {
            get { return _nodes; }
        }

        /// <summary>
        /// LineImagesFolderUrl is kept but never read, so no connecting lines are drawn between
        /// nodes, unlike the ComponentArt tree, which draws them with images from that folder.
        /// </summary>
        public string LineImagesFolderUrl { get; set; }

        /// <summary>Shown on an open node, to close it.</summary>
        public string CollapseImageUrl { get; set; }

        /// <summary>Shown on a closed node, to open it.</summary>
        public string ExpandImageUrl { get; set; }

        public string ParentNodeImageUrl { get; set; }

        public string LeafNodeImageUrl { get; set; }

        protected override void OnPreRender(System.EventArgs e)
        {
            base.OnPreRender(e);
            Page.ClientScript.RegisterClientScriptBlock(typeof(TreeView), "tree", Script, true);
        }

        protected override void AddAttributesToRender(HtmlTextWriter writer)
        {
            writer.AddAttribute(HtmlTextWriterAttribute.Id, ClientID);
            writer.AddAttribute(HtmlTextWriterAttribute.Class, ("caTree " + CssClass).Trim());
            AddUrl(writer, "data-expand", ExpandImageUrl);
            AddUrl(writer, "data-collapse", CollapseImageUrl);
            AddUrl(writer, "data-parent", ParentNodeImageUrl);
            AddUrl(writer, "data-leaf", LeafNodeImageUrl);
            ControlStyle.AddAttributesToRender(writer, this);
        }

        private void AddUrl(HtmlTextWriter writer, string name, string url)
        {
            if (!string.IsNullOrEmpty(url))
                writer.AddAttribute(name, ResolveUrl(url));
        }

        protected override void RenderContents(HtmlTextWriter writer)
        {
            RenderNodes(writer, _nodes);
        }

        private void RenderNodes(HtmlTextWriter writer, TreeViewNodeCollection nodes)
        {
            writer.RenderBeginTag(HtmlTextWriterTag.Ul);
            foreach (TreeViewNode node in nodes)
            {
                writer.RenderBeginTag(HtmlTextWriterTag.Li);
                bool parent = node.Nodes.Count > 0 || !string.IsNullOrEmpty(node.ContentCallbackUrl);
                if (!string.IsNullOrEmpty(node.ContentCallbackUrl))
                {
                    writer.AddAttribute(HtmlTextWriterAttribute.Class, "caToggle");
                    writer.AddAttribute(HtmlTextWriterAttribute.Onclick, "caTreeExpand(this," + Quote(ResolveUrl(node.ContentCallbackUrl)) + ");");
                    writer.RenderBeginTag(HtmlTextWriterTag.Span);
                    writer.Write(string.IsNullOrEmpty(ExpandImageUrl) ? "+" : "<img src=\"" + ResolveUrl(ExpandImageUrl) + "\" alt=\"\" />");
                    writer.RenderEndTag();
                }
                writer.AddAttribute(HtmlTextWriterAttribute.Href, "#");
                writer.AddAttribute(HtmlTextWriterAttribute.Onclick, node.ClientSideCommand + ";return false;");
                writer.RenderBeginTag(HtmlTextWriterTag.A);
                string image = parent ? ParentNodeImageUrl : LeafNodeImageUrl;
                if (!string.IsNullOrEmpty(image))
                    writer.Write("<img src=\"" + ResolveUrl(image) + "\" alt=\"\" /> ");
                writer.Write(node.Text);
                writer.RenderEndTag();
                // Child nodes set on the server always render open and get no toggle. Only nodes
                // with a ContentCallbackUrl can be expanded and collapsed in the browser, whereas
                // the ComponentArt tree lets any node with children collapse.
                if (node.Nodes.Count > 0)
                    RenderNodes(writer, node.Nodes);
                writer.RenderEndTag();
            }
            writer.RenderEndTag();
        }

        private static string Quote(string value)
        {
            return "'" + value.Replace("\\", "\\\\").Replace("'", "\\'") + "'";
        }
    }
}
