/*
 * Base class for user controls that provides the logged-in user and localized string lookup. The
 * user is loaded once per control instance. Page-specific strings are keyed by the control's base
 * type name, with a leading "SSWeb." prefix removed, followed by "_" and the string ID.
 */
using System;
using System.Web;

using RalveLia;
using RalveLia.Config;
using RalveLia.Config.Remoting.Interfaces; using RalveLia.Config.Remoting.POCO;

namespace SSWeb.HelperClasses
{
    public class WebUserControlBase : System.Web.UI.UserControl
    {
        #region Properties

        protected ConfigUser _currentUser = null;
        protected ConfigUser CurrentUser
        {
            get
            {
                // The user is loaded on first access and cached in _currentUser for the life of
                // this control instance. It is found by the active account's SiteID and Username
                // together with the impersonation flag.
                if (this._currentUser == null)
                {
                    var settings = AppConfigFile.Settings;
                    var activeUser = Authentication.ActiveAccount;
                    _currentUser = ConfigUser.GetOne(activeUser.SiteID, activeUser.Username, Authentication.IsImpersonating);
                }
                return this._currentUser;
            }
        }

        #endregion

        #region Protected Methods

        protected string GlobalString(string ID)
        {
            return EvbeDex.Common.ResourceManager.GetGlobalResourceString(ID);
        }

        protected string PageString(string ID)
        {
            return GetResourceString(ID);
        }

        protected string GetResourceString(string ID)
        {
            string prefix = "SSWeb.";
            string postFix = "_";
            // BaseType is used because ASP.NET compiles each .ascx into a generated class that
            // derives from the code-behind class. For example, a code-behind class SSWeb.Foo.Bar
            // looks up "Foo.Bar_" + ID and passes "Foo.Bar_" as the second argument.
            string resourceID = this.GetType().BaseType.ToString();
            if (resourceID.StartsWith(prefix))
                resourceID = resourceID.Substring(prefix.Length);

            return EvbeDex.Common.ResourceManager.GetGlobalResourceString(resourceID + "_" + ID, resourceID + postFix);
        }

        #endregion
    }
}
