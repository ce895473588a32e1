using System;

namespace RalveLia.Config.Remoting.POCO {
	/// <summary>
	/// A data file checked on the service: Message is "OK", "ZIPError" or "Exception: ...".
	/// </summary>
	[Serializable]
	public class FileCheckInfo {
		public string Filename="";
		public string Message="";
	}
}
