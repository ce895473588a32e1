/*
 * Counts spider sessions per day in the "spdrentryfiles" stats. Each processed session adds one to
 * the record for its entry file and spider id, and marks the item changed so a later save writes
 * it. Sessions with no entry file are skipped. LoadItem reads stored records back as spider text
 * records.
 */
using System.IO;
using SStatSvc.Config;
using SStatSvc.LogFiles.Smarter;
using SStatSvc.LogFiles.Smarter.Lookups;

namespace SStatSvc.Stats
{
    /// <summary>
    /// Counts spider sessions per entry file and spider id.
    /// </summary>
    public class EntryFilesStatsItem_Spider : DailyTotalStatsBase
    {
        public EntryFilesStatsItem_Spider(SiteSettings detailsIn) : base(detailsIn, "spdrentryfiles")
        {
        }

        public virtual void ProcessSession(SessionItemRecord theSession, SiteSettings details, LookupFile_String lookupURIs, int spiderId)
        {
            string key = theSession.EntryFile(lookupURIs, details);
            if (key.Length > 0)
            {
                TextStatsItemRecord_Spider item = GetOrAddTextItem_Spider(key, spiderId);
                item.Sessions++;
                HasChanged = true;
            }
        }

        public override DailyTotalStatsRecordBase LoadItem(BinaryReader reader)
        {
            TextStatsItemRecord_Spider item = new TextStatsItemRecord_Spider();
            item.Load(reader);
            return item;
        }
    }
}
