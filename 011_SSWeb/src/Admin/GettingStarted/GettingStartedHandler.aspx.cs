/*
 * Handles posts from the welcome wizard and the getting-started checklist, and keeps the results
 * in the application settings. A first-run post that carries an "admin" field, sent while the
 * wizard progress is below 3, validates and stores the administrator name and password, then
 * redirects to the sign-in page. Any other request reads the "i", "done", "completed" and
 * "dontshow" values and changes the shared GettingStartedStatus object. The changed object is then
 * handed back by reassigning AppConfigFile.Settings. Parse failures and any other exception are
 * caught and written to the console, so nothing is saved for a bad request.
 */
using System;
using System.Web;
using System.Web.Security;
using System.Web.SessionState;
using System.Web.UI;
using System.Web.UI.HtmlControls;
using System.Web.UI.WebControls;
using System.Web.UI.WebControls.WebParts;
using System.Web.Services;
using RalveLia.Config;
using EvbeDex.Common;

namespace SSWeb.Admin.GettingStarted
{
    [WebService(Namespace = "http://tempuri.org/")]
    [WebServiceBinding(ConformsTo = WsiProfiles.BasicProfile1_1)]
    public class GettingStartedHandler : IHttpHandler, IRequiresSessionState
    {

        public void ProcessRequest(HttpContext context)
        {
            try
            {
                // A missing value defaults to -1, meaning no question. A non-numeric value throws
                // a FormatException, and the catch below swallows it.
                int questionNum = Int32.Parse(context.Request["i"] ?? "-1");
                bool questionComplete = Boolean.Parse(context.Request["done"] ?? "false");
                bool completed = Boolean.Parse(context.Request["completed"] ?? "false");
                bool dontShowAgain = Boolean.Parse(context.Request["dontshow"] ?? "false");

                // The first run (before the welcome wizard's step 3) names the system administrator
                // and finishes the wizard; the sign-in page follows.
                string admin = context.Request.Form["admin"];
                if (admin != null && AppConfigFile.Settings.WelcomeWizardProgress < 3)
                {
                    string password = context.Request.Form["password"] ?? "";
                    // The confirmation check compares the untrimmed password, but the stored value
                    // is trimmed. For example, "abc " matched by "abc " is saved as "abc".
                    if (admin.Trim().Length == 0 || password.Trim().Length == 0 || password != context.Request.Form["confirm"])
                    {
                        // Redirect with false does not end the response, so the return that
                        // follows is what stops the settings from being written.
                        context.Response.Redirect("~/GettingStarted.htm?error=true", false);
                        return;
                    }
                    ConfigSettings config = AppConfigFile.Settings;
                    config.RalveLiaAdmin = admin.Trim();
                    config.RalveLiaPassword = password.Trim();
                    config.WelcomeWizardProgress = 3;
                    AppConfigFile.Settings = config;
                    context.Response.Redirect("~/Login.aspx", false);
                    return;
                }

                var settings = AppConfigFile.Settings.GettingStartedStatus;

                // "dontshow" takes priority over every other parameter and only marks the
                // checklist completed.
                if (dontShowAgain)
                {
                    if (settings != null)
                    {
                        settings.Completed = true;
                        AppConfigFile.Settings = AppConfigFile.Settings;
                    }
                    return;
                }
                // A request with no question index and no completed flag clears Completed, so the
                // checklist shows again.
                if (!dontShowAgain && !completed && questionNum == -1)
                {
                    if (settings != null)
                    {
                        settings.Completed = false;
                        AppConfigFile.Settings = AppConfigFile.Settings;
                    }
                    return;
                }

                // Indexes outside the status array are ignored. For example, i=5 with five entries
                // changes nothing.
                if (settings != null && questionNum < settings.QuestionStatus.Length && questionNum >= 0)
                {
                    settings.QuestionStatus[questionNum] = questionComplete;
                    settings.Completed = completed;
                    AppConfigFile.Settings = AppConfigFile.Settings;
                }
            }
            catch (Exception ex)
            {
                Console.WriteLine(ex);
            }
        }

        /// <summary>
        /// Returning false makes ASP.NET create a new handler for each request.
        /// </summary>
        public bool IsReusable
        {
            get
            {
                return false;
            }
        }
    }
}
