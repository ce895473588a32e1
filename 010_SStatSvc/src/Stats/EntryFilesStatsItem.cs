/*
 * Counts sessions per entry file for the daily totals. Each processed session adds one to the text
 * record for its entry file, and stored records are read back as text records.
 */
using RalveLia.Config;
using SStatSvc.Config;
using SStatSvc.LogFiles.Smarter;
using SStatSvc.LogFiles.Smarter.Lookups;
using System.IO;

namespace SStatSvc.Stats
{
	/// <summary>
	/// Keeps track of session entry files
	/// </summary>
	public class EntryFilesStatsItem : DailyTotalStatsBase
	{
        public EntryFilesStatsItem(SiteSettings detailsIn) : base(detailsIn, "entryfiles") { }

		public virtual void ProcessSession(SessionItemRecord theSession, SiteSettings details, LookupFile_String lookupURIs)
		{
            string key = "";
            key = theSession.EntryFile(lookupURIs, details);

            // Sessions whose entry file comes back empty are not counted and leave HasChanged
            // untouched.
            if (key.Length > 0)
            {
                TextStatsItemRecord item = GetOrAddTextItem(key);
                item.Sessions++;
                HasChanged = true;
            }
		}

		public override DailyTotalStatsRecordBase LoadItem(BinaryReader reader)
		{
			TextStatsItemRecord rec = new TextStatsItemRecord();
			rec.Load(reader);
			return rec;
		}
	}
}
