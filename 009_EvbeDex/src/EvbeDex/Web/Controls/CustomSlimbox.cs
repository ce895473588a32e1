/*
 * Wraps a client-side popup window driven by CustomSlimbox.js. It renders an empty div and, on
 * full requests, registers the script file and an InitialSBLoad call; server code opens and closes
 * the window with ShowWindow and CloseWindow. Client code reports window events by posting back
 * against the UpdatePanel named in UpdatePanelControl, and OnLoad raises the matching server
 * event. That postback call is emitted only when a handler is attached, so UpdatePanelControl must
 * then resolve; otherwise FindControl returns null and reading its ClientID throws.
 */
using System;
using System.ComponentModel;
using System.Web;
using System.Web.Security;
using System.Web.UI;
using System.Web.UI.HtmlControls;
using System.Web.UI.WebControls;
using System.Web.UI.WebControls.WebParts;
using System.IO;

namespace EvbeDex.Web.Controls
{
    [ToolboxData("<{0}:CustomSlimbox runat=server></{0}:CustomPageTitle>")]
    public class CustomSlimbox : WebControl
    {
        #region -- Event Handlers --

        public delegate void WindowClose();
        public event WindowClose OnWindowClose;

        public delegate void WindowInit();
        public event WindowInit OnWindowInit;

        #endregion

        #region -- Properties --

        [Category("Appearance"),
        Bindable(true),
        DefaultValue("")]
        public string UpdatePanelControl
        {
            // Kept in view state so the panel name survives postbacks. It is matched against the
            // full ClientID, or against a ClientID ending in '_' plus this value.
            get { return (string)ViewState["UpdatePanelControl"]; }
            set { ViewState["UpdatePanelControl"] = value; }
        }

        #endregion

        #region -- Event --

        protected override void OnLoad(EventArgs e)
        {
            // __EVENTARGUMENT carries the second __doPostBack argument. It is absent on a GET, so
            // the value falls back to empty and matches no case; lowercasing lets 'OnWindowInit'
            // match 'onwindowinit'.
            string eventarg = Page.Request.Form["__EVENTARGUMENT"] ?? string.Empty;
            switch (eventarg.ToLowerInvariant())
            {
                case "onwindowclose":
                    if (OnWindowClose != null) OnWindowClose();
                    break;

                case "onwindowinit":
                    if (OnWindowInit != null) OnWindowInit();
                    break;
            }

            base.OnLoad(e);
        }

        protected override void OnPreRender(EventArgs e)
        {
            // The script file and the init call are registered on every full request; partial
            // (UpdatePanel) postbacks rely on the script the client already has.
            ScriptManager scriptManager = ScriptManager.GetCurrent(Page);
            if (scriptManager == null || !scriptManager.IsInAsyncPostBack)
            {
                string onWindowInitEvent = "";
                if (OnWindowInit != null)
                {
                    // The panel's ClientID is the postback target, and 'OnWindowInit' is the
                    // argument that OnLoad later switches on.
                    onWindowInitEvent = "__doPostBack(\"" + FindControl<UpdatePanel>(UpdatePanelControl).ClientID + "\", \"OnWindowInit\");";
                }

                Page.ClientScript.RegisterClientScriptBlock(this.GetType(),
                    "script", File.ReadAllText(this.Page.Server.MapPath("~/Scripts/CustomSlimbox.js")), true);

                // Width and Height are cut to whole numbers, so 450.6px passes 450. A percentage
                // passes only its number.
                Page.ClientScript.RegisterStartupScript(this.GetType(), "load",
                    string.Format("InitialSBLoad('{0}', '{1}', {2}, {3});", this.ClientID, onWindowInitEvent, (int)this.Width.Value, (int)this.Height.Value), true);
            }

            base.OnPreRender(e);
        }

        protected override void Render(HtmlTextWriter writer)
        {
            // Writes only an empty div whose id is the ClientID that the registered script calls
            // receive.
            writer.Write(@"<div id=""{0}"" class=""CSB""></div>", this.ClientID);
        }

        #endregion

        #region -- Methods --

        public void ShowWindow(string pageSrc, string pageTitle)
        {
            // This goes through ScriptManager rather than Page.ClientScript, so it also runs after
            // an async UpdatePanel postback. Because the key is fixed, only the first call in a
            // request is kept.
            ScriptManager.RegisterStartupScript(this.Page, this.GetType(), "ShowNewSlimboxWindow",
                string.Format("ShowSBWindow(\"{0}\", \"{1}\", \"{2}\", \"{3}\", {4}, {5});",
                    pageTitle, pageSrc, this.ClientID, WebPath.VirtualAppPath + "App_Themes/" + this.Page.Theme + "/Images/loading.gif",
                    (int)this.Width.Value, (int)this.Height.Value), true);
        }

        public void CloseWindow()
        {
            string onWindowCloseEvent = "";
            if (OnWindowClose != null)
            {
                // This string ends up inside a single-quoted script argument; its double quotes
                // don't end that argument.
                onWindowCloseEvent = "__doPostBack(\"" + FindControl<UpdatePanel>(UpdatePanelControl).ClientID + "\", \"OnWindowClose\");";
            }

            ScriptManager.RegisterClientScriptBlock(this.Page, this.GetType(), "CloseNewSlimboxWindow",
                "CloseSBWindow('" + this.ClientID + "', '" + onWindowCloseEvent + "');", true);
        }


        /// <summary>
        ///     Recursively search children controls for a control with matching ClientID
        ///     with generics!!!
        /// </summary>
        public T FindControl<T>(string id) where T : Control
        { return FindControl<T>(Page, id); }

        /// <summary>
        /// Searches depth first for the first control of type T whose ClientID equals id, ignoring
        /// case, or ends with '_' plus id. For example, 'upMain' matches 'ctl00_Content_upMain'.
        /// The search descends only into controls that are not of type T. It returns null when
        /// nothing matches.
        /// </summary>
        public static T FindControl<T>(Control startingControl, string id) where T : Control
        {
            T found = default(T); //null in this case
            int controlCount = startingControl.Controls.Count;
            if (controlCount > 0)
            {
                for (int i = 0; i < controlCount; i++)
                {
                    Control ctl = startingControl.Controls[i];
                    if (ctl is T)
                    {
                        found = startingControl.Controls[i] as T;
                        if (0 == string.Compare(id, found.ClientID, true)
                                            || found.ClientID.EndsWith("_" + id))
                        {
                            break;
                        }
                        else found = default(T);
                    }
                    else
                    {
                        // A match found deeper in the tree stops the scan of the remaining
                        // siblings.
                        found = FindControl<T>(ctl, id);
                        if (found != null) break;
                    }
                }
            }
            return found;
        }

        #endregion

    }
}
