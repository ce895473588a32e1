/*
 * A menu entry control that keeps its settings in view state and renders itself, with its visible
 * sub items, as nested li and ul markup under the nearest MenuBar ancestor. Its sub items are the
 * MenuItem children among its own controls, reached through Items. AllItems flattens them depth
 * first, and the check helpers filter that sequence. Checked draws on three sources in turn: a
 * value set in the current request, then the ids the bar read from its posted hidden field, then
 * view state. Rendering gives each entry one link behaviour: a client-side check toggle, a URL, a
 * script, an inert link for parents, or a postback to the target that carries the item's UniqueID.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Globalization;
using System.Linq;
using System.Web;
using System.Web.UI;

using EvbeDex.Common;

namespace EvbeDex.Web.WebControls
{
    /// <summary>
    /// One entry of a MenuBar, with its own sub items. An entry with NavigateUrl is a link, one
    /// with ClientSideCommand runs that script, a checkable one toggles its check in the browser
    /// (one per Checkgroup), and any other entry without sub items posts back, raising Click and
    /// the bar's Clicked.
    /// </summary>
    [ParseChildren(false), PersistChildren(true)]
    [ToolboxData("<{0}:MenuItem runat=server></{0}:MenuItem>")]
    public class MenuItem : Control
    {
        /// <summary>
        /// A Separator entry renders as an empty li with class separator, and every other setting
        /// of the item is ignored.
        /// </summary>
        public enum Modes
        {
            Normal,
            Separator
        }

        /// <summary>
        /// Raised through OnClick, with this item as the sender.
        /// </summary>
        public event EventHandler Click;

        /// <summary>
        /// Created on first use of Items. It keeps no list of its own but views this control's
        /// children, so items from markup and from code are counted together.
        /// </summary>
        private MenuItemCollection _items;
        /// <summary>
        /// Set when Checked is assigned in this request. It is not kept in view state, so every
        /// request starts false and posted state applies again until code sets Checked.
        /// </summary>
        private bool _checkedSet;

        public MenuItemCollection Items
        {
            get { return _items ?? (_items = new MenuItemCollection(this)); }
        }

        public string Text
        {
            // An empty Text lets DisplayText fall back to the resource and then to the ID.
            get { return (string)ViewState["Text"] ?? string.Empty; }
            set { ViewState["Text"] = value; }
        }

        public string Value
        {
            // Unlike the other string properties this can be null. CheckItem compares with ==, so
            // a null Value matches only a null value argument.
            get { return (string)ViewState["Value"]; }
            set { ViewState["Value"] = value; }
        }

        /// <summary>
        /// Global resource for the text when Text is empty, e.g. "@Chart".
        /// </summary>
        public string ResourceID
        {
            get { return (string)ViewState["ResourceID"] ?? string.Empty; }
            set { ViewState["ResourceID"] = value; }
        }

        public string NavigateUrl
        {
            get { return (string)ViewState["NavigateUrl"] ?? string.Empty; }
            set { ViewState["NavigateUrl"] = value; }
        }

        public string ClientSideCommand
        {
            get { return (string)ViewState["ClientSideCommand"] ?? string.Empty; }
            set { ViewState["ClientSideCommand"] = value; }
        }

        public string CssClass
        {
            get { return (string)ViewState["CssClass"] ?? string.Empty; }
            set { ViewState["CssClass"] = value; }
        }

        public Modes Mode
        {
            // An item with no stored mode is Normal.
            get { return ViewState["Mode"] == null ? Modes.Normal : (Modes)ViewState["Mode"]; }
            set { ViewState["Mode"] = value; }
        }

        public bool Checkable
        {
            get { return ViewState["Checkable"] != null && (bool)ViewState["Checkable"]; }
            set { ViewState["Checkable"] = value; }
        }

        /// <summary>
        /// Checkable items of one group behave as radio buttons.
        /// </summary>
        public string Checkgroup
        {
            get { return (string)ViewState["Checkgroup"] ?? string.Empty; }
            set { ViewState["Checkgroup"] = value; }
        }

        /// <summary>
        /// An alias of Checkgroup; both read and write the same view state entry.
        /// </summary>
        public string GroupID
        {
            get { return Checkgroup; }
            set { Checkgroup = value; }
        }

        /// <summary>
        /// A value set in this request wins; otherwise a postback gives the state the browser
        /// posted in the bar's hidden field.
        /// </summary>
        public bool Checked
        {
            get
            {
                // Posted state is used only for checkable items under a bar that has posted data.
                // It is looked up by UniqueID, the same value RenderEntry writes as data-uid.
                MenuBar bar = OwnerBar;
                if (!_checkedSet && Checkable && bar != null && bar.PostedChecked != null)
                    return bar.PostedChecked.Contains(UniqueID);
                return ViewState["Checked"] != null && (bool)ViewState["Checked"];
            }
            set
            {
                // Marking the value as set makes it override the posted state for the rest of this
                // request.
                ViewState["Checked"] = value;
                _checkedSet = true;
            }
        }

        internal MenuBar OwnerBar
        {
            get
            {
                // Walks up through any controls in between, such as parent items, to the nearest
                // MenuBar. The result is null when the item is under no bar.
                Control c = Parent;
                while (c != null && !(c is MenuBar))
                    c = c.Parent;
                return (MenuBar)c;
            }
        }

        internal string DisplayText
        {
            // Fallback order is Text, then the global resource named by ResourceID, then ID, then
            // empty. For example, an empty Text with ResourceID "@Chart" shows that resource's
            // string.
            get { return Text.Length > 0 ? Text : ResourceID.Length > 0 ? ResourceManager.GetGlobalResourceString(ResourceID) : ID ?? string.Empty; }
        }

        /// <summary>
        /// This item's sub items and theirs.
        /// </summary>
        internal IEnumerable<MenuItem> AllItems()
        {
            // Pre-order: each item comes before its own sub items, so A with sub item A1, followed
            // by B, yields A, A1, B. Invisible items are included.
            foreach (MenuItem item in Items)
            {
                yield return item;
                foreach (MenuItem sub in item.AllItems())
                    yield return sub;
            }
        }

        private IEnumerable<MenuItem> Checkables(string group)
        {
            // A null or empty group selects the checkable items of every group.
            return AllItems().Where(m => m.Checkable && (string.IsNullOrEmpty(group) || m.Checkgroup == group));
        }

        /// <summary>
        /// Checks the sub items (of the group, when given) whose Value is value and unchecks the
        /// others.
        /// </summary>
        public void CheckItem(string value, string group = null)
        {
            // Every matching item is assigned, so those with a different Value are unchecked. Each
            // assignment also marks the item as set in this request, overriding what the browser
            // posted.
            foreach (MenuItem item in Checkables(group).ToList())
                item.Checked = item.Value == value;
        }

        public void CheckItem(int value, string group = null)
        {
            // The invariant culture turns -5 into "-5" whatever the thread culture is.
            CheckItem(value.ToString(CultureInfo.InvariantCulture), group);
        }

        /// <summary>
        /// The Value of the first checked sub item (of the group, when given); empty when none.
        /// </summary>
        public string CheckedValue(string group = null)
        {
            // The first checked item in AllItems order wins. An item with a null Value gives an
            // empty string, the same as no checked item.
            MenuItem item = Checkables(group).FirstOrDefault(m => m.Checked);
            return item == null ? string.Empty : item.Value ?? string.Empty;
        }

        public int? CheckedValueInt(string group = null)
        {
            int value;
            // Empty or non-numeric values give null; for example "12" gives 12 and "" gives null.
            if (int.TryParse(CheckedValue(group), NumberStyles.Integer, CultureInfo.InvariantCulture, out value))
                return value;
            return null;
        }

        public IEnumerable<MenuItem> CheckedItems()
        {
            // ToList takes a snapshot, so later changes to Checked do not alter the returned list.
            return AllItems().Where(m => m.Checkable && m.Checked).ToList();
        }

        protected internal virtual void OnClick(EventArgs e)
        {
            if (Click != null)
                Click(this, e);
        }

        protected override void Render(HtmlTextWriter writer)
        {
            // An item outside any bar renders with no target and no check field. Checkable items
            // then render without the toggle, and leaf items get an inert link.
            MenuBar bar = OwnerBar;
            RenderEntry(writer, bar, bar == null ? null : bar.CheckedFieldID);
        }

        /// <summary>
        /// Writes the item as a list entry whose postback goes to target; checkable items toggle
        /// in checkField when one is given.
        /// </summary>
        internal void RenderEntry(HtmlTextWriter writer, Control target, string checkField)
        {
            if (Mode == Modes.Separator)
            {
                writer.AddAttribute(HtmlTextWriterAttribute.Class, "separator");
                writer.RenderBeginTag(HtmlTextWriterTag.Li);
                writer.RenderEndTag();
                return;
            }
            // Invisible sub items are left out of the markup and of the submenu class, so an item
            // whose sub items are all invisible renders as a leaf.
            List<MenuItem> subItems = Items.Where(m => m.Visible).ToList();
            // Check behaviour needs a field to write to; without one, the item falls through to
            // the link branches.
            bool checkable = Checkable && checkField != null;
            // For example, CssClass "big" on a checked, checkable item with sub items gives "big
            // checkable checked submenu". With an empty CssClass, Trim removes the leading space.
            string css = (CssClass + (checkable ? " checkable" : "") + (checkable && Checked ? " checked" : "") + (subItems.Count > 0 ? " submenu" : "")).Trim();
            if (css.Length > 0)
                writer.AddAttribute(HtmlTextWriterAttribute.Class, css);
            // The id is written only for an item that has an ID and is rendered for its own bar.
            if (ID != null && target == OwnerBar)
                writer.AddAttribute(HtmlTextWriterAttribute.Id, ClientID);
            writer.AddAttribute("data-uid", UniqueID);
            if (checkable && Checkgroup.Length > 0)
                writer.AddAttribute("data-checkgroup", Checkgroup);
            writer.RenderBeginTag(HtmlTextWriterTag.Li);

            if (checkable)
            {
                writer.AddAttribute(HtmlTextWriterAttribute.Href, "javascript:void(0);");
                // A group is passed as a quoted, JavaScript-escaped string argument; no group
                // passes null.
                writer.AddAttribute(HtmlTextWriterAttribute.Onclick, "return EvbeDexMenuCheck(this,'" + checkField + "'," + (Checkgroup.Length > 0 ? "'" + HttpUtility.JavaScriptStringEncode(Checkgroup) + "'" : "null") + ");");
            }
            else if (NavigateUrl.Length > 0)
            {
                // Paths starting with ~ are resolved against the application; other URLs are
                // written unchanged.
                writer.AddAttribute(HtmlTextWriterAttribute.Href, NavigateUrl.StartsWith("~") ? ResolveUrl(NavigateUrl) : NavigateUrl);
                // No return false is appended here, so the link is still followed after the script
                // unless the script cancels it.
                if (ClientSideCommand.Length > 0)
                    writer.AddAttribute(HtmlTextWriterAttribute.Onclick, ClientSideCommand);
            }
            else if (ClientSideCommand.Length > 0)
            {
                writer.AddAttribute(HtmlTextWriterAttribute.Href, "javascript:void(0);");
                // Appending return false cancels the link's default action, so the click only runs
                // the script.
                writer.AddAttribute(HtmlTextWriterAttribute.Onclick, ClientSideCommand + ";return false;");
            }
            else if (subItems.Count > 0 || target == null)
                writer.AddAttribute(HtmlTextWriterAttribute.Href, "javascript:void(0);");
            else
                writer.AddAttribute(HtmlTextWriterAttribute.Href, "javascript:" + target.Page.ClientScript.GetPostBackEventReference(target, UniqueID));
            writer.RenderBeginTag(HtmlTextWriterTag.A);
            writer.WriteEncodedText(DisplayText);
            writer.RenderEndTag();

            // Sub items render with the same target and check field, so nested checkable items
            // share the bar's hidden field.
            if (subItems.Count > 0)
            {
                writer.RenderBeginTag(HtmlTextWriterTag.Ul);
                foreach (MenuItem item in subItems)
                    item.RenderEntry(writer, target, checkField);
                writer.RenderEndTag();
            }
            writer.RenderEndTag();
        }
    }
}
