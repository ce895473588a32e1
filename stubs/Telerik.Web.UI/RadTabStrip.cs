// Stand-in for Telerik.Web.UI.RadTabStrip, RadTab, RadMultiPage and RadPageView (outside assembly
// Telerik.Web.UI), written from the callers in this tree. The tab strip switches the page views of
// the multipage named by MultiPageID in the browser; both keep the selected index across postbacks.
using System;
using System.Collections.ObjectModel;
using System.Collections.Specialized;
using System.Web.UI;
using System.Web.UI.WebControls;

namespace Telerik.Web.UI
{
    /// <summary>
    /// Tabs and page views switch only in the browser, and the selected index comes back through
    /// hidden inputs. LoadPostData always returns false and RaisePostDataChangedEvent is empty, so
    /// no server event follows a tab change, unlike Telerik, whose tab strip can raise TabClick.
    /// </summary>
    [ParseChildren(true), PersistChildren(false)]
    public class RadTabStrip : WebControl, IPostBackDataHandler
    {
        private readonly Collection<RadTab> _tabs = new Collection<RadTab>();

        public RadTabStrip() : base(HtmlTextWriterTag.Div)
        {
        }

        [PersistenceMode(PersistenceMode.InnerProperty)]
        public Collection<RadTab> Tabs
        {
            get { return _tabs; }
        }

        /// <summary>ID of the RadMultiPage whose views the tabs show.</summary>
        public string MultiPageID { get; set; }

        public int SelectedIndex
        {
            get { return ViewState["SelectedIndex"] == null ? 0 : (int)ViewState["SelectedIndex"]; }
            set { ViewState["SelectedIndex"] = value; }
        }

        public bool LoadPostData(string postDataKey, NameValueCollection postCollection)
        {
            int index;
            if (int.TryParse(postCollection[UniqueID], out index))
                SelectedIndex = index;
            return false;
        }

        public void RaisePostDataChangedEvent()
        {
        }

        protected override void OnPreRender(EventArgs e)
        {
            base.OnPreRender(e);
            Page.ClientScript.RegisterClientScriptBlock(typeof(RadTabStrip), "select",
                "function radSelectTab(a,i,mp){var ul=a.parentNode.parentNode;" +
                "for(var k=0;k<ul.children.length;k++)ul.children[k].className=k==i?'rtsLI rtsSelected':'rtsLI';" +
                "ul.parentNode.querySelector('input').value=i;var m=mp&&document.getElementById(mp);" +
                "if(m){var v=m.querySelectorAll(':scope>div');for(var k=0;k<v.length;k++)v[k].style.display=k==i?'':'none';" +
                "m.querySelector(':scope>input').value=i;}return false;}", true);
        }

        protected override void AddAttributesToRender(HtmlTextWriter writer)
        {
            writer.AddAttribute(HtmlTextWriterAttribute.Id, ClientID);
            writer.AddAttribute(HtmlTextWriterAttribute.Class, "RadTabStrip " + CssClass);
            ControlStyle.AddAttributesToRender(writer, this);
        }

        protected override void RenderContents(HtmlTextWriter writer)
        {
            Control multiPage = string.IsNullOrEmpty(MultiPageID) ? null : NamingContainer.FindControl(MultiPageID);
            string multiPageId = multiPage == null ? "" : multiPage.ClientID;
            writer.AddAttribute(HtmlTextWriterAttribute.Type, "hidden");
            writer.AddAttribute(HtmlTextWriterAttribute.Name, UniqueID);
            writer.AddAttribute(HtmlTextWriterAttribute.Value, SelectedIndex.ToString());
            writer.RenderBeginTag(HtmlTextWriterTag.Input);
            writer.RenderEndTag();
            writer.RenderBeginTag(HtmlTextWriterTag.Ul);
            for (int i = 0; i < _tabs.Count; i++)
            {
                writer.AddAttribute(HtmlTextWriterAttribute.Class, i == SelectedIndex ? "rtsLI rtsSelected" : "rtsLI");
                writer.RenderBeginTag(HtmlTextWriterTag.Li);
                writer.AddAttribute(HtmlTextWriterAttribute.Href, "#");
                writer.AddAttribute(HtmlTextWriterAttribute.Onclick, "return radSelectTab(this," + i + ",'" + multiPageId + "');");
                writer.RenderBeginTag(HtmlTextWriterTag.A);
                writer.WriteEncodedText(_tabs[i].Text ?? "");
                writer.RenderEndTag();
                writer.RenderEndTag();
            }
            writer.RenderEndTag();
        }
    }

    public class RadTab
    {
        public string ID { get; set; }

        public string Text { get; set; }
    }

    /// <summary>Holds RadPageView children and shows the selected one.</summary>
    [ParseChildren(false), PersistChildren(true)]
    public class RadMultiPage : WebControl, IPostBackDataHandler
    {
        public RadMultiPage() : base(HtmlTextWriterTag.Div)
        {
        }

        public int SelectedIndex
        {
            get { return ViewState["SelectedIndex"] == null ? 0 : (int)ViewState["SelectedIndex"]; }
            set { ViewState["SelectedIndex"] = value; }
        }

        public bool LoadPostData(string postDataKey, NameValueCollection postCollection)
        {
            int index;
            if (int.TryParse(postCollection[UniqueID], out index))
                SelectedIndex = index;
            return false;
        }

        public void RaisePostDataChangedEvent()
        {
        }

        protected override void RenderContents(HtmlTextWriter writer)
        {
            writer.AddAttribute(HtmlTextWriterAttribute.Type, "hidden");
            writer.AddAttribute(HtmlTextWriterAttribute.Name, UniqueID);
            writer.AddAttribute(HtmlTextWriterAttribute.Value, SelectedIndex.ToString());
            writer.RenderBeginTag(HtmlTextWriterTag.Input);
            writer.RenderEndTag();
            int index = 0;
            foreach (Control child in Controls)
            {
                RadPageView view = child as RadPageView;
                if (view != null)
                    view.Selected = index++ == SelectedIndex;
                child.RenderControl(writer);
            }
        }
    }

    public class RadPageView : Panel
    {
        internal bool Selected { get; set; }

        protected override void AddAttributesToRender(HtmlTextWriter writer)
        {
            if (!Selected)
                writer.AddStyleAttribute(HtmlTextWriterStyle.Display, "none");
            base.AddAttributesToRender(writer);
        }
    }
}
