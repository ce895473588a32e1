/*
 * Counts spider sessions per day in the "spdrpaths" stats. Each processed session adds one to the
 * record for its trimmed path string and spider id, and marks the item changed so a later save
 * writes it. Sessions whose path is empty after trimming are skipped. LoadItem reads stored
 * records back as spider text records.
 */
using System.IO;
using SStatSvc.Config;
using SStatSvc.LogFiles.Smarter;
using SStatSvc.LogFiles.Smarter.Lookups;

namespace SStatSvc.Stats
{
    /// <summary>
    /// Counts spider sessions per navigation path string and spider id.
    /// </summary>
    public class PathsStatsItem_Spider : DailyTotalStatsBase
    {
        public PathsStatsItem_Spider(SiteSettings detailsIn) : base(detailsIn, "spdrpaths")
        {
        }

        public virtual void ProcessSession(SessionItemRecord theSession, SiteSettings details, LookupFile_String lookupURIs, int spiderId)
        {
            string theValue = theSession.PathString(lookupURIs, details).Trim();
            if (theValue.Length > 0)
            {
                TextStatsItemRecord_Spider item = GetOrAddTextItem_Spider(theValue, spiderId);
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
