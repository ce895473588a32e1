namespace SSWeb.HelperClasses.Seo
{
	/// <summary>
	/// Horizontal placement of a report column's content.
	/// </summary>
	public enum ReportColumnHorizontalAlignment
	{
		/// <summary>
		/// Align to the left
		/// </summary>
		Left,
		/// <summary>
		/// Align in the center
		/// </summary>
		Center,
		/// <summary>
		/// Align to the right
		/// </summary>
		Right
	}
}
