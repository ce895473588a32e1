using System;
using System.Web;
using System.Web.SessionState;
using System.Web.UI;
using System.Web.UI.HtmlControls;
using System.Web.UI.WebControls;
using System.Xml.Xsl;

using ALSARO.WebControls.Navigation;

[assembly:System.Web.UI.TagPrefix("alsaro","webmenu")]

namespace ALSARO.WebControls.Navigation
{
	#region Enums
	/// <summary>
	/// Defines the possible orientations of the menu (only used in ASPnetMenuStyle.ClassicHorizontal
	/// and ASPnetMenuStyle.ClassicVertical render modes)
	/// </summary>
	public enum ASPnetMenuAlignment
	{
		/// <summary>
		/// None is 0, so it is the value an unset field of this enum holds.
		/// </summary>
		None			= 0,
		TopLeft			= 1, 
		TopMiddle		= 2, 
		TopRight		= 3,
		BottomLeft		= 4,
		BottomMiddle	= 5, 
		BottomRight		= 6
	}

	/// <summary>
	/// Defines the type of render mode of the menu
	/// </summary>
	public enum ASPnetMenuStyle
	{
		/// <summary>
		/// Only FreeStyle honours a group's own ExpandDirection. ClassicHorizontal opens top-level
		/// subgroups below their items.
		/// </summary>
		ClassicHorizontal	= 0,
		ClassicVertical		= 1,
		FreeStyle			= 2,
		Default				= 3,
		ClassBased			= 4
	}

	/// <summary>
	/// Defines the transitional effect to be used when a subgroup of the menu expands/collapses
	/// Not all effects are supported by all browsers! (DXTransition should be supported by Internet Explorer 4.0x and above only)
	/// </summary>
	public enum ASPnetMenuEffect
	{
		/// <summary>
		/// None is 0, so unset values mean no transition effect.
		/// </summary>
		None					= 0,
		Fade					= 1,
		Inset					= 2,
		Pixelate				= 3,
		StretchLeftRight		= 4,
		StretchTopDown			= 5,
		Dissolve				= 6,
		SquareIris				= 7,
		Random					= 8
	}
	#endregion
}
