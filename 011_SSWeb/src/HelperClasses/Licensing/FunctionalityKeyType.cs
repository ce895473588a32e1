using System;

namespace SSWeb.HelperClasses.Licensing
{
	/// <summary>
	///  Enum for the functionality key type of a license
	/// </summary>
	public enum FunctionalityKeyType 
	{
		/// <summary>Pro License</summary>
		Professional = 1,
		/// <summary>Enterprise License</summary>
		Enterprise = 2
	};
}
