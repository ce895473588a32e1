namespace SStatSvc.LogFiles
{
	/// <summary>
	/// Defines various HTTP methods.
	/// </summary>
    public enum ProtocolMethod : byte
    {
	    /// <summary>
	    /// Get
	    /// </summary>
        MethodGet      = (byte)0,

	    /// <summary>
	    /// Post
	    /// </summary>
        MethodPost     = (byte)1,

	    /// <summary>
	    /// Head
	    /// </summary>
        MethodHead     = (byte)2,

	    /// <summary>
	    /// Options
	    /// </summary>
        MethodOptions  = (byte)3,

	    /// <summary>
	    /// Propfind
	    /// </summary>
        MethodPropFind = (byte)4,

        /// <summary>
        /// Any HTTP method not listed above.
        /// </summary>
        MethodOther    = (byte)99
    }
}
