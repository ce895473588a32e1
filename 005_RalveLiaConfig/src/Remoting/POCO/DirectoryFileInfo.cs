using System;

namespace RalveLia.Config.Remoting.POCO {
	/// <summary>
	/// A file or folder on the service's machine.
	/// </summary>
	[Serializable]
	public class DirectoryFileInfo {
		public string Name="";
		public string FullName="";
		public bool IsFolder;
	}
}
