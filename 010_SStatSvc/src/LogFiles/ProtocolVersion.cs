namespace SStatSvc.LogFiles
{
	/// <summary>
	/// Supported HTTP versions.
	/// </summary>
    public enum ProtocolVersion : byte
    {
	    /// <summary>
	    /// HTTP 1.0
	    /// </summary>
		Version10	 = (byte)0,

	    /// <summary>
	    /// HTTP 1.1
	    /// </summary>
        Version11	 = (byte)1,

	    /// <summary>
	    /// Another version that is not supported.
	    /// </summary>
        OtherVersion = (byte)99,
    }
}
