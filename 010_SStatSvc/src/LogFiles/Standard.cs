/*
 * Byte-sized codes for HTTP method, HTTP version and cache result, with 99 set aside for other
 * methods and versions.
 */
using System;

namespace SStatSvc.LogFiles
{
	#region Flags
	public enum ProtocolMethods:byte
	{
		METHOD_GET=0, 
		METHOD_POST=1, 
		METHOD_HEAD=2,
		METHOD_OPTIONS=3,
		METHOD_PROPFIND=4,

		METHOD_OTHER=99
	}

	public enum ProtocolVersions:byte
	{
		HTTP_1_0=0, 
		HTTP_1_1=1,

		OTHER=99
	}

	public enum CacheHitTypes : byte {MISS=0,HIT=1}
	#endregion
}
