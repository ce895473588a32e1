/*
 * Event data for a search bar search, carrying the query text given to the constructor.
 */
using System;
using System.Web.UI;

namespace SSWeb.UserControls
{
	public class SearchBarDoSearchEventArgs : EventArgs
	{
		public string Query { get; set; }

		public SearchBarDoSearchEventArgs(string query)
		{
			this.Query = query;
		}
	}
}
