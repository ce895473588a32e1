using System.IO;
using System.Xml.Serialization;

namespace RalveLia.Config.ConfigFiles {
	/// <summary>
	/// One site's file, Sites/Site{ID}.xml under AppConfigFile.ConfigPath: its settings and its users.
	/// </summary>
	[XmlRoot("Site")]
	public class SiteConfigFile {
		public ConfigSiteSettings Settings;
		public ConfigUser[] Users=new ConfigUser[0];

		protected static object Locker=new object();

		public static string GetPath(int siteID) {
			return Path.Combine(AppConfigFile.ConfigPath, "Sites", "Site"+siteID+".xml");
		}

		/// <summary>
		/// Null when the file is missing; throws when it is broken.
		/// </summary>
		public static SiteConfigFile Load(int siteID) {
			lock(Locker) {
				return ConfigXml.Load<SiteConfigFile>(GetPath(siteID));
			}
		}

		/// <summary>
		/// Reads the file (or starts an empty one), lets change alter it, and writes it back.
		/// </summary>
		public static void Update(int siteID, System.Action<SiteConfigFile> change) {
			lock(Locker) {
				SiteConfigFile file=ConfigXml.Load<SiteConfigFile>(GetPath(siteID)) ?? new SiteConfigFile();
				change(file);
				ConfigXml.Save(GetPath(siteID), file);
			}
		}

		public static void Delete(int siteID) {
			lock(Locker) {
				if(File.Exists(GetPath(siteID))) {
					File.Delete(GetPath(siteID));
				}
			}
		}
	}
}
