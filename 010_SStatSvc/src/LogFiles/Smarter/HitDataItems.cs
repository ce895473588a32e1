using System;
using SStatSvc.Utility;
using SStatSvc.LogFiles;
using SStatSvc.LogFiles.Smarter;
using SStatSvc.LogFiles.Smarter.Lookups;

namespace SStatSvc.LogFiles.Smarter
{
	/// <summary>
	/// Defines the bit-masks of the various bits of data that the LogFile writer
	/// can store.
	/// </summary>
    [Flags()]
    public enum HitDataItems : long
    {
	    /// <summary>
	    /// Stores username.
	    /// </summary>
	    UserNameCS                  = 0x0000000000000008,

	    /// <summary>
	    /// Stores method.
	    /// </summary>
	    MethodCS					= 0x0000000000000040,

	    /// <summary>
	    /// Stores uri stem.
	    /// </summary>
	    UriStemCS                   = 0x0000000000000080,

	    /// <summary>
	    /// Stores Uri query.
	    /// </summary>
	    UriQueryCS					= 0x0000000000000100,

	    /// <summary>
	    /// Stores status code.
	    /// </summary>
	    StatusSC					= 0x0000000000000200,

	    /// <summary>
	    /// Stores win32 status code.
	    /// </summary>
	    Win32StatusSC				= 0x0000000000000400,

	    /// <summary>
	    /// Stores bytes sent.
	    /// </summary>
	    BytesSC						= 0x0000000000000800,

	    /// <summary>
	    /// Stores byts received.
	    /// </summary>
	    BytesCS						= 0x0000000000001000,

	    /// <summary>
	    /// Stores time taken to process.
	    /// </summary>
	    TimeTaken					= 0x0000000000002000,

	    /// <summary>
	    /// Stores protocol version.
	    /// </summary>
	    VersionCS					= 0x0000000000004000,

	    /// <summary>
	    /// Stores referrer.
	    /// </summary>
	    ReferrerCS					= 0x0000000000040000,

	    /// <summary>
	    /// Stores cache hit information.
	    /// </summary>
	    CacheHit                    = 0x0000000000080000,

	    /// <summary>
	    /// Stores bytes sent, using a "small" format (1 byte instead of 4).
	    /// </summary>
        BytesSmallSC				= 0x0000000000400000,

	    /// <summary>
	    /// Stores bytes received, using a "small" format (1 byte instead of 4).
	    /// </summary>
        BytesSmallCS				= 0x0000000000800000,

	    /// <summary>
	    /// Stores sc win32 status (using 9 bytes instead of 2-byte format).
	    /// </summary>
        Win32Status64SC				= 0x0000000001000000,

	    /// <summary>
	    /// No data is stored.
	    /// </summary>
        None                        = 0x0000000000000000,
    }
}
