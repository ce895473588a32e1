using System.IO;
using SStatSvc.Config;
using SStatSvc.LogFiles.Smarter;
using SStatSvc.LogFiles.Smarter.Lookups;

namespace SStatSvc.Stats
{
	/// <summary>
	/// Collector for exit pages stats.  This collects an entry per day.
	/// </summary>
	public class ExitPagesStatsItem : DailyTotalStatsBase
	{

        /// <summary>
        /// Creates an ExitPagesStatsItem.
        /// </summary>
        /// <param name="detailsIn">Site details.</param>
        public ExitPagesStatsItem(SiteSettings detailsIn): 
			base(detailsIn, "exitpages")
		{

		}

        /// <summary>
        /// Processes the session item passed in to see if it contains information to
        /// update the stats item with.  This should be called only once per session.
        /// </summary>
        /// <param name="theSession">The session to process information from.</param>
        /// <param name="details">The site details the session is for.</param>
        public virtual void ProcessSession(SessionItemRecord theSession, SiteSettings details, LookupFile_String lookupURIs)
        {
			// An empty exit page means there is nothing to count, so the session is skipped and
			// the item is not marked as changed.
			string key = "";
            key = theSession.ExitPage(lookupURIs, details);
			if (key.Length > 0)
			{
				TextStatsItemRecord item = GetOrAddTextItem(key);
				// This counts sessions rather than hits, so calling it twice for the same session
				// would count that session twice.
				item.Sessions++;
				HasChanged = true;
			}
        }

        /// <summary>
        /// Loads the item from the reader.
        /// </summary>
        /// <param name="reader">Reader to read the item from.</param>
        /// <returns>A DailyTotalStatsItem loaded from the reader.</returns>
        public override DailyTotalStatsRecordBase LoadItem(BinaryReader reader)
        {
            // The archive stores text records, so they have to be read back with the text record
            // type. If the base record type were used, the stream would go out of step.
            TextStatsItemRecord item = new TextStatsItemRecord();
            item.Load(reader);
            return item;
        }
	}
}
