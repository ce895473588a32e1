using System;

namespace RalveLia.Config.Remoting.POCO {
	/// <summary>
	/// A log export's progress; when Done, File names the zip to fetch, or Status starts with
	/// "Error:".
	/// </summary>
	[Serializable]
	public class ExportActivityStatus {
		public string Status="";
		public bool Done;
		public string File="";
	}
}
