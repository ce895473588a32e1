namespace SStatSvc.LogFiles
{
	/// <summary>
	/// Various supported log data types
	/// </summary>
	internal enum DataTypeFlags : byte
	{
		#region Public members

		/// <summary>
		/// Unknown data type.
		/// </summary>
		unknown	= 0,

		/// <summary>
		/// Datetime datatype - date portion
		/// </summary>
		datePart = 1,

		/// <summary>
		/// Datetime datatype - time portion
		/// </summary>
		timePart = 2,

		/// <summary>
		/// s-ip (server IP)
		/// </summary>
		s_ip	 = 3,

        /// <summary>
        /// s_port (server port)
        /// </summary>
        s_port	 = 4,

		/// <summary>
		/// c-ip (client IP address)
		/// </summary>
		c_ip	 = 5,

		/// <summary>
		/// cs-username (not supported by this utility)
		/// </summary>
		cs_username = 6,

		/// <summary>
		/// s-sitename (not supported by this utility)
		/// </summary>
		s_sitename = 7,

		/// <summary>
		/// s-computername (not supported by this utility)
		/// </summary>
		s_computername = 8,

		/// <summary>
		/// cs-method
		/// </summary>
		cs_method = 9,

		/// <summary>
		/// cs-uri-stem
		/// </summary>
		cs_uri_stem = 10,

		/// <summary>
		/// cs-uri-query
		/// </summary>
		cs_uri_query = 11,

		/// <summary>
		/// sc-status
		/// </summary>
		sc_status = 12,

		/// <summary>
		/// sc-win32-status
		/// </summary>
		sc_win32_status = 13,

		/// <summary>
		/// sc-bytes
		/// </summary>
		sc_bytes = 14,

		/// <summary>
		/// cs-bytes
		/// </summary>
		cs_bytes = 15,

		/// <summary>
		/// time-taken
		/// </summary>
		time_taken = 16,

		/// <summary>
		/// cs-version
		/// </summary>
		cs_version = 17,

		/// <summary>
		/// cs-host
		/// </summary>
		cs_host = 18,

		/// <summary>
		/// cs(User-Agent)
		/// </summary>
		cs_User_Agent = 19,

		/// <summary>
		/// cs(Cookie)
		/// </summary>
		cs_Cookie = 20,

		/// <summary>
		/// cs(Referer)
		/// </summary>
		cs_Referer = 21,

		/// <summary>
		/// sc(cache-hit)
		/// </summary>
		cache_hit = 22,

		/// <summary>
		/// s-dns
		/// </summary>
		s_dns	 = 23,

		/// <summary>
		/// c-dns
		/// </summary>
		c_dns	 = 24,

		#endregion
	}
}
