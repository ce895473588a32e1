using System;

namespace RalveLia.Config {
	/// <summary>
	/// A user's named set of report filters, one filter a line.
	/// </summary>
	[Serializable]
	public class FilterSet {
		public string guid=Guid.NewGuid().ToString("N");
		public string name="";
		public string[] filters=new string[0];

		public int size {
			get { return filters.Length; }
		}

		/// <summary>
		/// The filters as the service's Filters query value: one a line.
		/// </summary>
		public string GetFilterString() {
			return string.Join("\n", filters);
		}
	}
}
