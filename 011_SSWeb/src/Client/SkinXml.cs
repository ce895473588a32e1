using System.IO;
using System.Linq;
using System.Xml.Linq;
using EvbeDex.Web;

namespace SSWeb
{
    /// <summary>
    /// The skins installed under App_Themes, and a skin's Skin.xml description
    /// </summary>
    public class SkinXml
    {
        public string Title { get; set; }

        /// <summary> Names of the installed skins (the folders of App_Themes) </summary>
        public static string[] GetSTIF3Skins()
        {
            string path = Path.Combine(WebPath.PhysicalAppPath, "App_Themes");
            if (!Directory.Exists(path))
                return new string[0];
            return Directory.GetDirectories(path).Select(Path.GetFileName).OrderBy(n => n).ToArray();
        }

        /// <summary> Reads a Skin.xml file; its title is the Title element or attribute of the root </summary>
        public static SkinXml GetSkinXml(string filename)
        {
            XElement root = XDocument.Load(filename).Root;
            return new SkinXml { Title = (string)root.Element("Title") ?? (string)root.Attribute("Title") ?? "" };
        }
    }
}
