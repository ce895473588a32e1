using System;

namespace RalveLia.Config.GridColumn
{
	/// <summary>
	/// Serializable so the value can be stored with saved grid column settings; renaming or
	/// reordering members changes stored values.
	/// </summary>
	[Serializable]
	public enum GridDataType
	{
		/// <summary>
		/// A string
		/// </summary>
		String,
		/// <summary>
		/// Html enabled
		/// </summary>
		StringHtml,
		/// <summary>
		/// An image URL
		/// </summary>
		Image,
		/// <summary>
		/// A numeric value
		/// </summary>
		Number,
		/// <summary>
		/// A link URL
		/// </summary>
		Link,
		/// <summary>
		/// A date time value
		/// </summary>
		DateTime,
		/// <summary>
		/// A time span value
		/// </summary>
		TimeSpan
	}
}
