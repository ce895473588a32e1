using System;
using System.Xml.Serialization;

namespace RalveLia.Config {
	/// <summary>
	/// A folder that a site's log files are read from.
	/// </summary>
	[Serializable]
	public class ConfigLogLocation {
		public string LocationGUID=Guid.NewGuid().ToString("N");
		public string FilePath="";
		public string FileWildcard="*.log";
		/// <summary>
		/// Days log files are kept after import; -1 takes the server default.
		/// </summary>
		public int MaxDays=-1;
		public int CompressDays=-1;
		public bool IncludeArchiveFiles=false;
		public bool IncludeSubdirectories=false;

		[XmlIgnore]
		public string LocationGuid {
			get { return LocationGUID; }
			set { LocationGUID=value; }
		}
	}
}
