using System;
using EvbeDex.Common.Utilities.Text;

namespace RalveLia.Config.ConfigFiles {
	/// <summary>
	/// A page whose listed query string variables make each value count as its own page.
	/// </summary>
	[Serializable]
	public class DynamicPage {
		public string guid=Guid.NewGuid().ToString("N");
		public string pageMatchText="";
		public TextMatchOptions matchOption;
		public string[] queryStringVariables=new string[0];
	}
}
