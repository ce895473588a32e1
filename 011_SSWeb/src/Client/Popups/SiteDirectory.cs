/*
 * Represents a directory among site resources; its GetImageFile override returns an empty name
 * instead of the base class's file icon.
 */
using System.Web;
using RalveLia.Config.ConfigFiles;
using RalveLia.Config.Remoting.POCO;
using SSWeb.HelperClasses;

namespace SSWeb.Client.Popups
{
    /// <summary>
    /// Summary description for SiteDirectory.
    /// </summary>
    public class SiteDirectory : SiteResource
    {
        public override string GetImageFile()
        {
            return "";
        }
    }
}
