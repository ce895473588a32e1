using System.Web.UI;

using EvbeDex.Common;

namespace EvbeDex.Web
{
    /// <summary>
    /// Base of the user controls that fill the shell's side panel. The shell hands each one the
    /// page shown beside it, the panel text, the panels' loaded state and the session key.
    /// </summary>
    public class SmarterPanelItem : UserControl
    {
        /// <summary>
        /// Address of the page shown in the content frame.
        /// </summary>
        public string PageURL { get; private set; }

        /// <summary>
        /// True when the panel is loaded for a newly chosen section.
        /// </summary>
        public bool IsInitialLoad { get; set; }

        public string PanelText { get; set; }

        /// <summary>
        /// JSON object of panel name to the id each panel had loaded, as the browser posted it.
        /// </summary>
        public string PanelLoadedJson { get; set; }

        public string SessionKey { get; set; }

        public void SetPageURL(string url)
        {
            PageURL = url;
        }

        protected string GlobalString(string id)
        {
            return ResourceManager.GetGlobalResourceString(id);
        }
    }
}
