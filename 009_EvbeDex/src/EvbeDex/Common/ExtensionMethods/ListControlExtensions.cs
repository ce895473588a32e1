using System.Globalization;
using System.Web.UI.WebControls;

namespace System
{
	/// <summary>
	/// Filling and choosing items of drop-down lists and other list controls
	/// </summary>
	public static class ListControlExtensions
	{
		public static void Add(this ListItemCollection items, string text, string value)
		{
			items.Add(new ListItem(text, value));
		}

		public static void Add(this ListItemCollection items, string text, int value)
		{
			items.Add(new ListItem(text, value.ToString(CultureInfo.InvariantCulture)));
		}

		/// <summary>
		/// Selects the item whose value is value (compared as invariant text); the selection stays as
		/// it was when no item has it.
		/// </summary>
		public static void SelectValue(this ListControl list, object value)
		{
			ListItem item = list.Items.FindByValue(Convert.ToString(value, CultureInfo.InvariantCulture) ?? string.Empty);
			if (item != null)
				list.SelectedIndex = list.Items.IndexOf(item);
		}
	}
}
