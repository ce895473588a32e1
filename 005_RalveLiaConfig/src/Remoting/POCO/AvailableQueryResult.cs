using System;
using System.Collections.Generic;

namespace RalveLia.Config.Remoting.POCO {
	/// <summary>
	/// A query function the service offers and the names of its inputs.
	/// </summary>
	[Serializable]
	public class AvailableQueryResult {
		public string QueryName="";
		public List<string> Inputs=new List<string>();
	}
}
