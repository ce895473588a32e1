using System;
using ICSharpCode.SharpZipLib.Zip;
using ICSharpCode.SharpZipLib.Zip.Compression;
using ICSharpCode.SharpZipLib.Zip.Compression.Streams;
using SStatSvc.Config;
using SStatSvc.LogFiles;
using SStatSvc.LogFiles.Smarter;
using SStatSvc.Utility;

namespace SStatSvc.Stats
{
    /// <summary>
    /// This is the base class for processing stats from log entries.
    /// </summary>
    public class StatsItemBase: StatsItemQuery
    {
        /// <summary>
        /// Used to create the StatsItemBase
        /// </summary>
        protected StatsItemBase()
        {

        }

        /// <summary>
        /// Called when a log entry is available for processing.  The system calls
        /// each custom stats item in turn for each entry, so this gives the chance
        /// to collect information from the entry.
        /// </summary>
        /// <param name="logEntry">The log entry that is available for processing</param>
        /// <param name="statsEntry">Extra stats entry information collected by the engine</param>
        /// <param name="theHit">Most recent hit item available (if user is an active user)</param>
        /// <param name="theSession">Most recent session available (if user is an active user)</param>
        /// <param name="details">The current site details that information is being collected for</param>
        public virtual void Process(LogFileEntry logEntry, StatsEntryInfo statsEntry, Hit theHit, SessionItemRecord theSession, SiteSettings details)
        {
           
        }


        /// <summary>
        /// This is called after log processing is done.  The item must save to the disk now, using the passed in day so that
        /// the files saved stay consistent.  Commit() will be called on each item if AutoCommit is false.
        /// </summary>
        /// <param name="Day">The day relative to the log entries that have been processed</param>
        /// <param name="AutoCommit">Whether or not to automatically commit the results.</param>
        public virtual void Save(DateTime Day, bool AutoCommit)
        {
        }


        /// <summary>
        /// This is called when all Save's are completed and the file should move to its final intended locations.
        /// </summary>
        public virtual void Commit()
        {
        }

        /// <summary>
        /// This is called to load all of the information for the given day for processing
        /// </summary>
        /// <param name="Day">The day to load the data for.</param>
        public virtual void Load(DateTime Day)
        {
        }


        /// <summary>
        /// This is called between days to reset the information.
        /// </summary>
        public virtual void Clear()
        {
        }
    }
}
