/*
 * Builds client-switched tabs: HyperTabStrip holds HyperTabItem children and, in OnPreRender,
 * gives each one its owner and index and copies SelectedIndex onto the HyperMultiPage named by
 * MultiPageID. In its own OnPreRender the multi page hides every HyperPageView but the one at that
 * index. Script switches tabs on the client and writes the index into a hidden field named with
 * the strip's UniqueID, which the framework matches back to LoadPostData on postback. The multi
 * page follows the strip within a request only when the strip's PreRender runs first, that is,
 * when the strip comes earlier in the control tree.
 */
using System;
using System.Collections.Generic;
using System.Collections.Specialized;
using System.ComponentModel;
using System.Web;
using System.Web.UI;
using System.Web.UI.WebControls;
using EvbeDex.Common;

namespace EvbeDex.HyperControls
{
    /// <summary>
    /// Client-side options of a HyperTabStrip
    /// </summary>
    public class HyperTabStripOptions
    {
        /// <summary>
        /// Name of a script function called with the tab's client id and index after a tab is
        /// chosen.
        /// </summary>
        public string TabChanged = string.Empty;
    }

    /// <summary>
    /// A row of tabs. Choosing a tab on the client shows the page view of the same index in the
    /// MultiPageID multi page; the chosen index is posted back with the form.
    /// </summary>
    [ParseChildren(false), PersistChildren(true)]
    [ToolboxData("<{0}:HyperTabStrip runat=\"server\"></{0}:HyperTabStrip>")]
    public class HyperTabStrip : WebControl, IPostBackDataHandler
    {
        /// <summary>
        /// TabChanged is rendered as the data-tabchanged attribute only when it is not empty.
        /// </summary>
        public HyperTabStripOptions Options = new HyperTabStripOptions();

        [Bindable(true), DefaultValue(""), Category("Behavior")]
        public string MultiPageID
        {
            get { return (string)ViewState["MultiPageID"] ?? string.Empty; }
            set { ViewState["MultiPageID"] = value; }
        }

        [Bindable(true), DefaultValue(0), Category("Behavior")]
        public int SelectedIndex
        {
            // Not range-checked: an index with no matching tab marks no tab selected and, on the
            // multi page, hides every view.
            get { return (int)(ViewState["SelectedIndex"] ?? 0); }
            set { ViewState["SelectedIndex"] = value; }
        }

        /// <summary>
        /// The tab items among the child controls, hidden ones included
        /// </summary>
        public List<HyperTabItem> Tabs
        {
            get
            {
                // Built anew on each read from direct children only, so items nested inside other
                // controls are not tabs; the list order is the index used everywhere else.
                List<HyperTabItem> tabs = new List<HyperTabItem>();
                foreach (Control c in Controls)
                    if (c is HyperTabItem)
                        tabs.Add((HyperTabItem)c);
                return tabs;
            }
        }

        /// <summary>
        /// The client id of the selected tab, or empty when the index is out of range
        /// </summary>
        public string SelectedTabID
        {
            get
            {
                List<HyperTabItem> tabs = Tabs;
                // With three tabs and SelectedIndex 3, the check fails and the result is empty.
                return SelectedIndex >= 0 && SelectedIndex < tabs.Count ? tabs[SelectedIndex].ClientID : string.Empty;
            }
        }

        private HyperMultiPage MultiPage
        {
            // Searched in the strip's naming container; a missing ID or a control of another type
            // gives null, and then the strip neither drives pages nor renders data-multipage.
            get { return MultiPageID.Length == 0 ? null : NamingContainer.FindControl(MultiPageID) as HyperMultiPage; }
        }

        public bool LoadPostData(string postDataKey, NameValueCollection postCollection)
        {
            int index;
            // A missing or non-numeric value, or the current index, reports no change. For
            // example, a posted "2" while the index is 0 sets 2 and returns true.
            if (!int.TryParse(postCollection[postDataKey], out index) || index == SelectedIndex)
                return false;
            SelectedIndex = index;
            return true;
        }

        /// <summary>
        /// Called only after LoadPostData returned true; no event is raised for a change.
        /// </summary>
        public void RaisePostDataChangedEvent()
        {}

        protected override HtmlTextWriterTag TagKey
        {
            get { return HtmlTextWriterTag.Div; }
        }

        protected override void OnPreRender(EventArgs e)
        {
            base.OnPreRender(e);
            // Positions are set here, before rendering; an item rendered without them has no
            // owner, so it gets no onclick, no selected class and a data-index of 0.
            List<HyperTabItem> tabs = Tabs;
            for (int i = 0; i < tabs.Count; i++)
                tabs[i].SetPosition(this, i);
            if (MultiPage != null)
                MultiPage.SelectedIndex = SelectedIndex;
            // Registered under the HyperGrid type, the type whose assembly holds the script
            // resource.
            ClientScriptProxy.Current.RegisterClientScriptResource(this, typeof(HyperGrid), "EvbeDex.HyperControls.HyperTabStrip.js");
        }

        protected override void AddAttributesToRender(HtmlTextWriter writer)
        {
            if (ID == null)
                writer.AddAttribute(HtmlTextWriterAttribute.Id, ClientID);
            if (CssClass.Length == 0)
                writer.AddAttribute(HtmlTextWriterAttribute.Class, "HyperTabStrip");
            // Written after the default class so that a set CssClass is written by the base
            // instead, giving one class attribute in either case.
            base.AddAttributesToRender(writer);
            if (MultiPage != null)
                writer.AddAttribute("data-multipage", MultiPage.ClientID);
            if (Options.TabChanged.Length > 0)
                writer.AddAttribute("data-tabchanged", Options.TabChanged);
        }

        protected override void RenderContents(HtmlTextWriter writer)
        {
            base.RenderContents(writer);
            // The name equal to UniqueID is what routes the posted index to LoadPostData; the
            // _Selected id is what the client script updates.
            writer.Write("<input type=\"hidden\" name=\"{0}\" id=\"{1}_Selected\" value=\"{2}\" />", UniqueID, ClientID, SelectedIndex);
        }
    }

    /// <summary>
    /// One tab of a HyperTabStrip. The text is Text, the global resource LabelResourceID or the ID; a
    /// Count of zero or more is shown after it.
    /// </summary>
    [ToolboxData("<{0}:HyperTabItem runat=\"server\" />")]
    public class HyperTabItem : WebControl
    {
        /// <summary>
        /// Not kept in view state; they hold only what the strip's latest OnPreRender set.
        /// </summary>
        private HyperTabStrip strip;
        private int index;

        [Bindable(true), DefaultValue(""), Category("Appearance")]
        public string Text
        {
            get { return (string)ViewState["Text"] ?? string.Empty; }
            set { ViewState["Text"] = value; }
        }

        [Bindable(true), DefaultValue(""), Category("Appearance")]
        public string LabelResourceID
        {
            get { return (string)ViewState["LabelResourceID"] ?? string.Empty; }
            set { ViewState["LabelResourceID"] = value; }
        }

        [Bindable(true), DefaultValue(-1), Category("Appearance")]
        public int Count
        {
            // The default -1 hides the count, while 0 shows "(0)".
            get { return (int)(ViewState["Count"] ?? -1); }
            set { ViewState["Count"] = value; }
        }

        internal void SetPosition(HyperTabStrip strip, int index)
        {
            this.strip = strip;
            this.index = index;
        }

        protected override HtmlTextWriterTag TagKey
        {
            get { return HtmlTextWriterTag.A; }
        }

        protected override void AddAttributesToRender(HtmlTextWriter writer)
        {
            writer.AddAttribute(HtmlTextWriterAttribute.Id, ClientID);
            // For example, with no CssClass, an index of 1 and the strip's SelectedIndex 1, the
            // class is "HyperTabItem selected". The base attributes are not added, so the ID and
            // class written here are the only ones.
            writer.AddAttribute(HtmlTextWriterAttribute.Class, (CssClass.Length > 0 ? CssClass : "HyperTabItem") + (strip != null && strip.SelectedIndex == index ? " selected" : ""));
            writer.AddAttribute(HtmlTextWriterAttribute.Href, "#");
            writer.AddAttribute("data-index", index.ToString());
            if (strip != null)
                writer.AddAttribute(HtmlTextWriterAttribute.Onclick, string.Format("return HyperTabSelect('{0}', {1});", strip.ClientID, index));
        }

        protected override void RenderContents(HtmlTextWriter writer)
        {
            // Text wins, then the global resource named by LabelResourceID with leading '~'
            // removed, then the ID; the result is written without encoding.
            writer.Write(Text.Length > 0 ? Text : LabelResourceID.Length > 0 ? ResourceManager.GetGlobalResourceString(LabelResourceID.TrimStart('~')) : ID);
            if (Count >= 0)
                writer.Write(" <span class=\"count\">({0})</span>", Count);
        }
    }

    /// <summary>
    /// Holds the page views of a tab strip; only the selected one is shown.
    /// </summary>
    [ParseChildren(false), PersistChildren(true)]
    [ToolboxData("<{0}:HyperMultiPage runat=\"server\"></{0}:HyperMultiPage>")]
    public class HyperMultiPage : WebControl
    {
        [Bindable(true), DefaultValue(0), Category("Behavior")]
        public int SelectedIndex
        {
            get { return (int)(ViewState["SelectedIndex"] ?? 0); }
            set { ViewState["SelectedIndex"] = value; }
        }

        protected override HtmlTextWriterTag TagKey
        {
            get { return HtmlTextWriterTag.Div; }
        }

        protected override void OnPreRender(EventArgs e)
        {
            base.OnPreRender(e);
            // Only HyperPageView children are counted, and i is compared before it is incremented.
            // With views A, B, C and SelectedIndex 1, A gets 0 and is hidden, B gets 1 and is
            // shown, C gets 2 and is hidden.
            int i = 0;
            foreach (Control c in Controls)
                if (c is HyperPageView)
                    ((HyperPageView)c).SetPosition(i, i++ == SelectedIndex);
        }

        protected override void AddAttributesToRender(HtmlTextWriter writer)
        {
            if (ID == null)
                writer.AddAttribute(HtmlTextWriterAttribute.Id, ClientID);
            if (CssClass.Length == 0)
                writer.AddAttribute(HtmlTextWriterAttribute.Class, "HyperMultiPage");
            base.AddAttributesToRender(writer);
        }
    }

    /// <summary>
    /// One page of a HyperMultiPage, holding the controls written inside it
    /// </summary>
    [ParseChildren(false), PersistChildren(true)]
    [ToolboxData("<{0}:HyperPageView runat=\"server\"></{0}:HyperPageView>")]
    public class HyperPageView : WebControl
    {
        private int index;
        /// <summary>
        /// Starts true, so a view never positioned by a multi page renders visible with data-index
        /// 0.
        /// </summary>
        private bool selected = true;

        internal void SetPosition(int index, bool selected)
        {
            this.index = index;
            this.selected = selected;
        }

        protected override HtmlTextWriterTag TagKey
        {
            get { return HtmlTextWriterTag.Div; }
        }

        protected override void AddAttributesToRender(HtmlTextWriter writer)
        {
            if (ID == null)
                writer.AddAttribute(HtmlTextWriterAttribute.Id, ClientID);
            if (CssClass.Length == 0)
                writer.AddAttribute(HtmlTextWriterAttribute.Class, "HyperPageView");
            writer.AddAttribute("data-index", index.ToString());
            // Hidden views stay in the markup so the client script can show them without a
            // postback.
            if (!selected)
                writer.AddStyleAttribute(HtmlTextWriterStyle.Display, "none");
            base.AddAttributesToRender(writer);
        }
    }
}
