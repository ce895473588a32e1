/*
 * Bit flags, typed as long, that mark which fields a hit record carries. Each value is a single
 * distinct bit, so flags combine with OR and are tested with AND.
 */
using System;
using System.Web;

namespace SStatSvc.LogFiles.Smarter
{
	#region Data Flags
	public enum HitDataFlags : long
	{
		// Old HitDataFlags
		cs_username			= 0x0000008L,
		cs_method			= 0x0000040L,
		cs_uri_stem			= 0x0000080L,
		cs_uri_query		= 0x0000100L,
		sc_status			= 0x0000200L,
		sc_win32_status		= 0x0000400L,
		sc_bytes			= 0x0000800L,
		cs_bytes			= 0x0001000L,
		time_taken			= 0x0002000L,
		cs_version			= 0x0004000L,
		cs_Referer			= 0x0040000L,
		cache_hit			= 0x0080000L,
		sc_bytes_sm			= 0x0400000L,
		cs_bytes_sm			= 0x0800000L,
		// New HitDataFlags
		sc_win32_status_64	= 0x1000000L
	}
	#endregion
}
