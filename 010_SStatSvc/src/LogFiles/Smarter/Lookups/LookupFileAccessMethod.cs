using System.IO;
using ICSharpCode.SharpZipLib.Zip;
using SStatSvc.Utility;
using SStatSvc.Config;

namespace SStatSvc.LogFiles.Smarter.Lookups
{
    /// <summary>
    /// Enumeration of lookup file access methods (either read, or write)
    /// </summary>
    public enum LookupFileAccessMethod
    {
        /// <summary>
        /// File is only read.
        /// </summary>
        Read,
        /// <summary>
        /// File is written to.
        /// </summary>
        Write
    }
}
