using System;
using System.Collections.Generic;
using System.Linq;
using System.Web.UI;
using System.Web.UI.WebControls;

using EvbeDex.Common;

namespace EvbeDex.Web.WebControls
{
    /// <summary>
    /// A bar of MenuItems rendered as nested lists. A click on an item that posts back raises the
    /// item's Click and then the bar's Clicked with that item. The checks of checkable items are
    /// kept in a hidden field that the browser posts back.
    /// </summary>
    [ParseChildren(false), PersistChildren(true)]
    [ToolboxData("<{0}:MenuBar runat=server></{0}:MenuBar>")]
    public class MenuBar : WebControl, INamingContainer, IPostBackEventHandler
    {
        internal const string CheckScript =
            "window.EvbeDexMenuCheck=window.EvbeDexMenuCheck||function(a,fieldId,group){" +
            "var li=a.parentNode,f=document.getElementById(fieldId),on=!/\\bchecked\\b/.test(li.className);" +
            "function set(el,v){var k='|'+el.getAttribute('data-uid')+'|';el.className=el.className.replace(/\\s*\\bchecked\\b/g,'')+(v?' checked':'');" +
            "f.value=f.value.replace(k,'|');if(v)f.value+=el.getAttribute('data-uid')+'|';}" +
            "if(group){on=true;var all=document.querySelectorAll('li[data-checkgroup]');" +
            "for(var i=0;i<all.length;i++)if(all[i]!=li&&all[i].getAttribute('data-checkgroup')==group)set(all[i],false);}" +
            "set(li,on);return false;};";

        public event EventHandler<MenuClickedEventArgs> Clicked;

        private MenuItemCollection _items;
        private HashSet<string> _postedChecked;
        private bool _postedRead;

        public MenuBar() : base(HtmlTextWriterTag.Ul)
        {
        }

        public MenuItemCollection Items
        {
            get { return _items ?? (_items = new MenuItemCollection(this)); }
        }

        internal string CheckedFieldID
        {
            get { return ClientID + "_checked"; }
        }

        private string CheckedFieldName
        {
            get { return UniqueID + "$checked"; }
        }

        /// <summary>
        /// The unique IDs of the items checked in the browser, or null when nothing was posted.
        /// </summary>
        internal HashSet<string> PostedChecked
        {
            get
            {
                if (!_postedRead && Page != null && Page.IsPostBack)
                {
                    _postedRead = true;
                    string posted = Page.Request.Form[CheckedFieldName];
                    if (posted != null)
                        _postedChecked = new HashSet<string>(posted.Split(new[] { '|' }, StringSplitOptions.RemoveEmptyEntries));
                }
                return _postedChecked;
            }
        }

        internal IEnumerable<MenuItem> AllItems()
        {
            foreach (MenuItem item in Items)
            {
                yield return item;
                foreach (MenuItem sub in item.AllItems())
                    yield return sub;
            }
        }

        protected override void OnPreRender(EventArgs e)
        {
            base.OnPreRender(e);
            ClientScriptProxy.Current.RegisterStartupScript(this, typeof(MenuBar), "EvbeDexMenuCheck", CheckScript, true);
        }

        protected override void AddAttributesToRender(HtmlTextWriter writer)
        {
            // Rendering comes after view state is saved, so the class is widened for this render
            // only.
            string css = CssClass;
            CssClass = ("MenuBar " + css).Trim();
            base.AddAttributesToRender(writer);
            CssClass = css;
        }

        protected override void RenderContents(HtmlTextWriter writer)
        {
            foreach (MenuItem item in Items)
                item.RenderControl(writer);
        }

        public override void RenderEndTag(HtmlTextWriter writer)
        {
            base.RenderEndTag(writer);
            string value = "|" + string.Join("|", AllItems().Where(m => m.Checkable && m.Checked).Select(m => m.UniqueID)) + "|";
            writer.AddAttribute(HtmlTextWriterAttribute.Type, "hidden");
            writer.AddAttribute(HtmlTextWriterAttribute.Id, CheckedFieldID);
            writer.AddAttribute(HtmlTextWriterAttribute.Name, CheckedFieldName);
            writer.AddAttribute(HtmlTextWriterAttribute.Value, value.Length == 2 ? "|" : value);
            writer.RenderBeginTag(HtmlTextWriterTag.Input);
            writer.RenderEndTag();
        }

        /// <summary>
        /// The argument is the unique ID of the clicked item.
        /// </summary>
        public void RaisePostBackEvent(string eventArgument)
        {
            MenuItem item = AllItems().FirstOrDefault(m => m.UniqueID == eventArgument);
            if (item == null)
                return;
            item.OnClick(EventArgs.Empty);
            if (Clicked != null)
                Clicked(this, new MenuClickedEventArgs(item));
        }
    }
}
