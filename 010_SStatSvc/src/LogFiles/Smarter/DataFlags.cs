namespace SStatSvc.Data
{
	/// <summary>
	/// Bits of a stored hit record telling which optional fields follow its fixed part; the _16B
	/// and _32B/_64B pairs say in how many bytes a number is kept.
	/// </summary>
	[System.Flags]
	public enum DataFlags : long
	{
		UriStemExists = 0x0001,
		ProtocolStatusExists = 0x0002,
		Win32StatusExists_16B = 0x0004,
		Win32StatusExists_64B = 0x0008,
		BytesSentExists_16B = 0x0010,
		BytesSentExists_32B = 0x0020,
		BytesReceivedExists_16B = 0x0040,
		BytesReceivedExists_32B = 0x0080,
		TimeTakenMSExists = 0x0100,
		DateReferrerIDExists = 0x0200,
		CacheHitExists = 0x0400,
		MethodExists = 0x0800,
		UserNameExists = 0x1000,
		ProtocolVersionExists = 0x2000
	}
}
