/*
 * Server control that holds Widget controls and renders them inside one div, with a placeholder
 * when it has none. Widgets come from markup (ParseChildren fills Items), from Add, AddList and
 * AddRange, or from the OnLoadWidgets provider, which OnLoad and Reload call. Render writes each
 * widget, then registers a startup script that wires viewer events and stops default clicks on
 * dropdown-menu links.
 */
using System;
using System.Collections.Generic;
using System.Web.UI;
using SSWeb.HelperClasses;
using System.Web.UI.WebControls;
using System.Drawing;
using System.ComponentModel;
using System.Collections;

namespace SSWeb.UserControls.Common
{
    [ToolboxData("<{0}:WidgetContainer runat=server></{0}:WidgetContainer>")]
    [ToolboxBitmap(typeof(System.Web.UI.WebControls.Image))]
    [ParseChildren(true), PersistChildren(false)]
    public class WidgetContainer : Control, INamingContainer
    {
        public WidgetContainer()
        {
            this.Items = new List<Widget>();
        }

        /// <summary>
        /// Widgets parsed from markup go straight into this list without passing through Add, so
        /// they are rendered but not added to Controls.
        /// </summary>
        [DesignerSerializationVisibility(DesignerSerializationVisibility.Visible)]
        [PersistenceMode(PersistenceMode.InnerProperty)]
        public List<Widget> Items
        {
            get;
            private set;
        }

        /// <summary>
        /// If several handlers subscribe, invoking the event returns only the last handler's list.
        /// </summary>
        public delegate List<Widget> LoadEventHandler();
        public event LoadEventHandler OnLoadWidgets;

        public void AddRange(IEnumerable<Widget> _items)
        {
            foreach (Widget w in _items)
                this.Add(w);
        }

        public void AddList(List<Widget> _items)
        {
            foreach (Widget w in _items)
                this.Add(w);
        }

        /// <summary>
        /// Adding to Controls puts the widget into the page lifecycle under this naming container;
        /// its Menu is nested inside the widget itself.
        /// </summary>
        public void Add(Widget item)
        {
            if (item == null) return;

            this.Controls.Add(item);
            if ( item.Menu != null )
                item.Controls.Add(item.Menu);
            this.Items.Add(item);
        }

        /// <summary>
        /// Appends the provider's widgets without clearing Items or Controls first.
        /// </summary>
        public void Reload()
        {
            if (OnLoadWidgets != null)
                AddRange(OnLoadWidgets());
        }

        /// <summary>
        /// Any exception from the base load or the provider is discarded, leaving whatever widgets
        /// were added before it.
        /// </summary>
        protected override void OnLoad(EventArgs e)
        {
            try
            {
                base.OnLoad(e);
                if (OnLoadWidgets != null)
                    AddRange(OnLoadWidgets());
            }
            catch { }
        }

        protected override void Render(HtmlTextWriter writer)
        {
            writer.WriteLine("\r\n<!-- Site Tuning Widget -->");
            writer.WriteLine("<div id='{0}'>", ClientID);
            writer.Indent++;

            // Format argument 1 is the client id and argument 0 is the localized empty-view text.
            if (this.Items.Count == 0)
                writer.Write("<div class='NoItems' id='{1}NoItemsWrapper'>{0}</div>", GlobalStrings.NoItemsInThisView, ClientID);


            foreach (Widget widget in this.Items)
                widget.RenderControl(writer);

            writer.Indent--;
            writer.WriteLine("</div>");

            // RegisterViewerEvents is called only if the client page defines it.
            EvbeDex.Common.ClientScriptProxy.Current.RegisterStartupScript(this, this.GetType(), "RegisterViewerEvents", "$(document).ready(function() { if (typeof RegisterViewerEvents==='function') { RegisterViewerEvents(); } $(\".dropmenu a\").click(function(e) { e.preventDefault(); }); });", true);

        }
    }
}
