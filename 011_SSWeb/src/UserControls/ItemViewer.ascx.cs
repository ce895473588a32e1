/*
 * Shows a list of widgets through a widget container, or a single "no items" block when the list
 * is empty. LoadData replaces the list and passes it to the container. Render checks the list's
 * count to choose what to write, and the no-data text can be a literal default or a global
 * resource key.
 */
using System;
using System.Collections.Generic;
using System.Web;
using System.Web.Security;
using System.Web.UI;
using System.Web.UI.HtmlControls;
using System.Web.UI.WebControls;
using System.Web.UI.WebControls.WebParts;
using EvbeDex.Common;
using EvbeDex.Web.Controls;
using SSWeb.HelperClasses;
using SSWeb.UserControls.Common;

namespace SSWeb.UserControls
{
    public class ItemViewer : UserControl
    {
        protected WidgetContainer WidgetContainer1;
        protected GlobalizedLabel globalizedLabel;

        /// <summary>
        /// Public and reassigned by LoadData; both IsLoaded and TotalItems are read from its count.
        /// </summary>
        public List<Widget> Widgets = new List<Widget>();

        private string _noDataString = "";

        public bool IsLoaded => Widgets.Count > 0;

        public int TotalItems => Widgets.Count;
        [System.ComponentModel.Bindable(true)]
        [System.ComponentModel.Category("Appearance")]
        [System.ComponentModel.DefaultValue("")]
        public string NoDataString
        {
            get
            {
                // The text comes from the stored value's first character. Empty gives the default
                // no-data text, "@Key" is looked up with the "@" kept, "~Key" is looked up as
                // "Key", and any other text falls back to the default.
                return string.IsNullOrEmpty(_noDataString)
                    ? GlobalStrings.NoData 
                    : (_noDataString.StartsWith("@", StringComparison.InvariantCulture)
                        ? ResourceManager.GetGlobalResourceString(_noDataString) 
                        : (_noDataString.StartsWith("~", StringComparison.InvariantCulture)
                            ? ResourceManager.GetGlobalResourceString(_noDataString.Substring(1)) 
                            : GlobalStrings.NoData));
            }
            set
            {
                _noDataString = value;
            }
        }

        protected List<Widget> WidgetContainer_OnLoadWidgets()
        {
            // Returns an empty list in place of null so the container always receives a list.
            return Widgets ?? new List<Widget>();
        }

        public void LoadData(List<Widget> items)
        {
            Widgets = items;
            WidgetContainer1.AddList(Widgets);
        }

        /// <summary>
        /// With no widgets, only the no-items div is written and the child controls are not
        /// rendered at all.
        /// </summary>
        protected override void Render(HtmlTextWriter writer)
        {
            if (!IsLoaded)
            {
                writer.WriteLine("<div class=\"NoItems\">{0}</div>", NoDataString);
                return;
            }

            base.Render(writer);
        }

    }
}
