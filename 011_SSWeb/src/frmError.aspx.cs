/*
 * Shows the failing page path from the aspxerrorpath query value and a time-stamped generic
 * message, or sends permission errors to the login page.
 */
using System;

using EvbeDex.Web;

using EvbeDex.Common.Utilities;

using SSWeb.HelperClasses;

using RalveLia.Config.ConfigFiles;

namespace SSWeb
{
    /// <summary>
    /// General error handling page
    /// </summary>
	public partial class frmError : CustomPage
	{
        /// <summary>
        /// Event handler
        /// </summary>
        protected override void OnInit(EventArgs e)
        {
            // Handlers are attached before base.OnInit, so they are in place for this request's
            // Load and postback events.
            this.BackIcon.Click += new System.EventHandler(this.BackIcon_Click);
            this.Load += new EventHandler(this.Page_Load);
            base.OnInit(e);
        }

        private void BackIcon_Click(object sender, EventArgs e)
        {
            Response.Redirect("Default.aspx");
        }

        private void Page_Load(object sender, EventArgs e)
        {
            Title = GlobalStrings.Message;
            // Any permerror value, even an empty one, triggers the redirect, and the page labels
            // are not filled.
            if (Request.QueryString["permerror"] != null)
            {
                // .. show the login page
                Response.Redirect("Login.aspx?autologin=false");
                return;
            }

            try
            {
                string path = Request.QueryString["aspxerrorpath"] ?? "";
                // The path comes from the query string, so it is sanitized before being placed
                // into markup.
                lblPageName.Text = "<p>" + XSSHelper.SanitizeForHtml(path) + "</p>";

                lblError.Text = string.Format(GlobalStrings.GenericErrorFormat, DateTime.Now);

            }
            catch
            {
                lblError.Text = HelperClasses.Strings.frmError.UnknownException;
            }
        }
	}
}
