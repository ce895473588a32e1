// Stand-in for Telerik.WebControls.RadAjaxPanel, RadAjaxTimer and TickEventArgs (outside assembly
// Telerik.WebControls), written from the callers in this tree. The panel renders its children and
// the scripts the server queued for the response; the timer posts the page back after its interval
// and raises Tick.
using System;
using System.Collections.Generic;
using System.Web.UI;
using System.Web.UI.WebControls;

namespace Telerik.WebControls
{
    public class RadAjaxPanel : Panel
    {
        private readonly List<string> _responseScripts = new List<string>();

        /// <summary>Scripts run in the browser once the response is loaded.</summary>
        public List<string> ResponseScripts
        {
            get { return _responseScripts; }
        }

        protected override void RenderContents(HtmlTextWriter writer)
        {
            base.RenderContents(writer);
            if (_responseScripts.Count == 0)
                return;
            writer.AddAttribute(HtmlTextWriterAttribute.Type, "text/javascript");
            writer.RenderBeginTag(HtmlTextWriterTag.Script);
            foreach (string script in _responseScripts)
                writer.WriteLine(script);
            writer.RenderEndTag();
        }
    }

    public class TickEventArgs : EventArgs
    {
    }

    public class RadAjaxTimer : Control, IPostBackEventHandler
    {
        public delegate void TickDelegate(object sender, TickEventArgs e);

        public event TickDelegate Tick;

        /// <summary>Milliseconds between ticks.</summary>
        public int Interval
        {
            get { return ViewState["Interval"] == null ? 1000 : (int)ViewState["Interval"]; }
            set { ViewState["Interval"] = value; }
        }

        public bool AutoStart
        {
            get { return ViewState["AutoStart"] != null && (bool)ViewState["AutoStart"]; }
            set { ViewState["AutoStart"] = value; }
        }

        public void RaisePostBackEvent(string eventArgument)
        {
            if (Tick != null)
                Tick(this, new TickEventArgs());
        }

        protected override void Render(HtmlTextWriter writer)
        {
            if (!AutoStart || Page == null)
                return;
            writer.AddAttribute(HtmlTextWriterAttribute.Type, "text/javascript");
            writer.RenderBeginTag(HtmlTextWriterTag.Script);
            writer.Write("setTimeout(function(){" + Page.ClientScript.GetPostBackEventReference(this, "") + ";}, " + Interval + ");");
            writer.RenderEndTag();
        }
    }
}
