/*
 * Extends SmarterPanelItem with the virtual app path and a check of whether a named panel appears
 * in PanelLoadedJson, a JSON object mapping panel names to loaded ids.
 */
using System.Collections.Generic;
using System.Web.Script.Serialization;
using EvbeDex.Web;

namespace SSWeb.HelperClasses.Skinning
{
    public class RalveLiaPanelItem : SmarterPanelItem
    {
        protected string VR
        {
            get { return WebPath.VirtualAppPath; }
        }

        /// <summary>
        /// Returns true, with idLoaded set, only when the JSON parses to a dictionary containing
        /// panelName. A JSON null, a missing key or any deserialization exception returns false and
        /// leaves idLoaded null.
        /// </summary>
        protected bool IsPanelLoaded(string panelName, out string idLoaded)
        {
            idLoaded = null;

            try
            {
                var deserializer = new JavaScriptSerializer();

                Dictionary<string, string> dict = deserializer.Deserialize<Dictionary<string, string>>(PanelLoadedJson);

                if (dict != null && dict.ContainsKey(panelName))
                {
                    idLoaded = dict[panelName];
                    return true;
                }
            }
            catch
            {
                // Don't do anything. This page might not post back...
                // Unexpected deserialization value
            }

            return false;
        }
    }
}
