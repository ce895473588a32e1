using System;

namespace RalveLia.Config {
	/// <summary>
	/// A 2.x filter that applies to every report: rows whose FilterField matches Filter (with *
	/// wildcards) are left out.
	/// </summary>
	[Serializable]
	public class ConfigGlobalFilters {
		public string FilterField="";
		public string Filter="";
		public string FriendlyName="";
	}
}
