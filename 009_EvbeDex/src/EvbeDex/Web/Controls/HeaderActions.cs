/*
 * Renders the header's ul with list items in a fixed order: user name, alerts link, help menu
 * entries supplied by an event handler, and logout link. Settings live in view state; the user
 * name and logout items are skipped when their values are empty, while alerts show unless switched
 * off. The help menu markup is requested anew on every render through RenderHelpMenu.
 */
using System;
using System.Web;
using System.Web.UI;
using System.Web.UI.WebControls;

using EvbeDex.Common;

namespace EvbeDex.Web.Controls
{
    /// <summary>
    /// The action list at the top right of the shell: the signed-in user, the alerts link with
    /// its count, the help menu the page supplies through RenderHelpMenu, and the logout link.
    /// </summary>
    [ToolboxData("<{0}:HeaderActions runat=server />")]
    public class HeaderActions : WebControl
    {
        /// <summary>
        /// A handler fills HelpMenuHtml; RenderContents writes it without encoding, so it must
        /// already be valid, encoded li markup.
        /// </summary>
        public class GenerateHelpMenuEventArgs : EventArgs
        {
            /// <summary>
            /// List items (li elements) of the help menu, written as they are.
            /// </summary>
            public string HelpMenuHtml { get; set; }
        }

        /// <summary>
        /// Raised synchronously inside RenderContents, once per render, with a fresh argument
        /// object; without a handler no help items appear.
        /// </summary>
        public event EventHandler<GenerateHelpMenuEventArgs> RenderHelpMenu;

        /// <summary>
        /// The outer element is a ul, so each item written in RenderContents is a direct li child.
        /// </summary>
        public HeaderActions() : base(HtmlTextWriterTag.Ul)
        {
        }

        public string UserName
        {
            get { return (string)ViewState["UserName"] ?? string.Empty; }
            set { ViewState["UserName"] = value; }
        }

        public bool ShowAlerts
        {
            // Unset means true, so alerts are shown unless explicitly turned off.
            get { return ViewState["ShowAlerts"] == null || (bool)ViewState["ShowAlerts"]; }
            set { ViewState["ShowAlerts"] = value; }
        }

        /// <summary>
        /// Number of waiting alerts as text; empty when there are none.
        /// </summary>
        public string AlertsCount
        {
            // Any non-empty value marks alerts as active, including "0", which still gets the
            // active class and a count badge.
            get { return (string)ViewState["AlertsCount"] ?? string.Empty; }
            set { ViewState["AlertsCount"] = value; }
        }

        public string AlertsURL
        {
            get { return (string)ViewState["AlertsURL"] ?? string.Empty; }
            set { ViewState["AlertsURL"] = value; }
        }

        public string LogoutURL
        {
            get { return (string)ViewState["LogoutURL"] ?? string.Empty; }
            set { ViewState["LogoutURL"] = value; }
        }

        protected override void AddAttributesToRender(HtmlTextWriter writer)
        {
            if (CssClass.Length == 0)
                writer.AddAttribute(HtmlTextWriterAttribute.Class, "HeaderActions");
            base.AddAttributesToRender(writer);
        }

        protected override void RenderContents(HtmlTextWriter writer)
        {
            if (UserName.Length > 0)
            {
                writer.AddAttribute(HtmlTextWriterAttribute.Class, "username");
                writer.RenderBeginTag(HtmlTextWriterTag.Li);
                writer.WriteEncodedText(UserName);
                writer.RenderEndTag();
            }
            if (ShowAlerts)
            {
                // The extra "active" class appears only when a count is present.
                writer.AddAttribute(HtmlTextWriterAttribute.Class, AlertsCount.Length > 0 ? "alerts active" : "alerts");
                writer.RenderBeginTag(HtmlTextWriterTag.Li);
                // With no URL the link is a no-op; AlertsURL is written as given, whereas
                // LogoutURL goes through ResolveUrl so "~/" paths work there.
                writer.AddAttribute(HtmlTextWriterAttribute.Href, AlertsURL.Length > 0 ? AlertsURL : "javascript:void(0);");
                writer.RenderBeginTag(HtmlTextWriterTag.A);
                // The link label comes from the "@Alerts" global resource and is HTML-encoded.
                writer.WriteEncodedText(ResourceManager.GetGlobalResourceString("@Alerts"));
                if (AlertsCount.Length > 0)
                {
                    writer.AddAttribute(HtmlTextWriterAttribute.Class, "count");
                    writer.RenderBeginTag(HtmlTextWriterTag.Span);
                    writer.WriteEncodedText(AlertsCount);
                    writer.RenderEndTag();
                }
                writer.RenderEndTag();
                writer.RenderEndTag();
            }
            if (RenderHelpMenu != null)
            {
                GenerateHelpMenuEventArgs args = new GenerateHelpMenuEventArgs();
                RenderHelpMenu(this, args);
                // A null or empty result writes nothing.
                if (!string.IsNullOrEmpty(args.HelpMenuHtml))
                    writer.Write(args.HelpMenuHtml);
            }
            if (LogoutURL.Length > 0)
            {
                writer.AddAttribute(HtmlTextWriterAttribute.Class, "logout");
                writer.RenderBeginTag(HtmlTextWriterTag.Li);
                // ResolveUrl turns an application-relative "~/" path into one the browser can
                // follow.
                writer.AddAttribute(HtmlTextWriterAttribute.Href, ResolveUrl(LogoutURL));
                writer.RenderBeginTag(HtmlTextWriterTag.A);
                writer.WriteEncodedText(ResourceManager.GetGlobalResourceString("@Logout"));
                writer.RenderEndTag();
                writer.RenderEndTag();
            }
        }
    }
}
