using System;

namespace RalveLia.Config.ConfigFiles {
	/// <summary>
	/// A friendly name that reports show in place of a page's URL.
	/// </summary>
	[Serializable]
	public class PageAlias {
		public string guid=Guid.NewGuid().ToString("N");
		public string page="";
		public string alias="";
	}
}
