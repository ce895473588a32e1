/*
 * Every two seconds, a Telerik RadAjaxTimer inside a RadAjaxPanel triggers a tick. Each tick
 * pushes one value per registered gauge to the browser by calling that gauge's sendData_<ID>
 * function. Callers put named values in Data and map each gauge control to a Data key through
 * Gauges. A gauge whose key is missing from Data makes the tick throw KeyNotFoundException.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Data.SqlClient;
using System.Drawing.Design;
using System.Web;
using System.Web.UI;
using System.Web.UI.WebControls;
using System.Web.UI.WebControls.WebParts;
using System.Web.UI.HtmlControls;

using Telerik.WebControls;

namespace EvbeDex.Web.Controls
{
    /// <summary>
    /// Generates a Flash Gauge Manager.
    /// </summary>
    [ToolboxData("<{0}:FlashGaugeManager runat=server></{0}:FlashGaugeManager>")]
    public class FlashGaugeManagerOLD : WebControl, INamingContainer
    {

        RadAjaxPanel _ajaxPanel;
        RadAjaxTimer _ajaxTimer;
        Dictionary<String, Int64> _data;
        Dictionary<WebControl, String> _gauges;

        /// <summary>
        /// CreateChildControls picks one of these gateway script tags to match the request scheme.
        /// </summary>
        String scriptStringHttp = "<script type=\"text/javascript\" src=\"JavaScriptFlashGateway.js\"></script>";
        String scriptStringHttps = "<script type=\"text/javascript\" src=\"JavaScriptFlashGatewayHttps.js\"></script>";

        /// <summary>
        /// Class Constructor
        /// </summary>
        public FlashGaugeManagerOLD()
        {
            _data = new Dictionary<String, Int64>();
            _gauges = new Dictionary<WebControl, String>();
        }

        [Browsable(false)]
        public Dictionary<String, Int64> Data
        {
            get { return _data; }
        }

        [Browsable(false)]
        public Dictionary<WebControl, String> Gauges
        {
            get { return _gauges; }
        }

        /// <summary>
        /// Creates the child controls
        /// </summary>
        protected override void CreateChildControls()
        {
            if (this.Page.Request.IsSecureConnection)
            {
                Controls.Add(new LiteralControl(scriptStringHttps));
            }
            else
            {
                Controls.Add(new LiteralControl(scriptStringHttp));
            }

            _ajaxPanel = new RadAjaxPanel();
            _ajaxPanel.ID = "_ajaxPanel";
            Controls.Add(_ajaxPanel);

            _ajaxTimer = new RadAjaxTimer();
            _ajaxTimer.Tick += new RadAjaxTimer.TickDelegate(_ajaxTimer_Tick);
            _ajaxTimer.ID = "_ajaxTimer";
            _ajaxTimer.AutoStart = true;
            // The interval is in milliseconds, so 2000 gives one tick every two seconds.
            _ajaxTimer.Interval = 2000;
            _ajaxPanel.Controls.Add(_ajaxTimer);

            ChildControlsCreated = true;
        }

        private void _ajaxTimer_Tick(object sender, TickEventArgs e)
        {
            foreach (KeyValuePair<WebControl, String> kvp in Gauges)
            {
                // For example, gauge ID g1 mapped to key 'temp' with Data['temp'] = 42 adds the
                // script sendData_g1("42");.
                _ajaxPanel.ResponseScripts.Add("sendData_" + kvp.Key.ID + "(\"" + Data[kvp.Value] + "\");");
            }
        }

        /// <summary>
        /// Event triggered when the control is initialized.
        /// </summary>
        /// <param name="e">Event arguments.</param>
        protected override void OnInit(EventArgs e)
        {
            base.OnInit(e);
            // Children are built at init so the panel and timer are in the tree before postback
            // data and the Tick event are handled.
            EnsureChildControls();
        }

    }

}
