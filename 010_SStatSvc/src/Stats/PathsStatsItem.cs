/*
 * Counts sessions per path string under the "paths" stats name: each session adds one to the text
 * record keyed by its trimmed PathString value, and LoadItem reads those text records back from a
 * binary stream.
 */
using System;
using SStatSvc.LogFiles.Smarter;
using SStatSvc.LogFiles.Smarter.Lookups;

namespace SStatSvc.Stats
{
    public class PathsStatsItem : DailyTotalStatsBase
    {
        public PathsStatsItem(SStatSvc.Config.SiteSettings detailsIn)
            : base(detailsIn, "paths")
        {
        }

        public virtual void ProcessSession(SessionItemRecord theSession, SStatSvc.Config.SiteSettings details, LookupFile_String lookupURIs)
        {
            string theValue = "";
            theValue = theSession.PathString(lookupURIs, details).Trim();
            // Because the value is trimmed first, a whitespace-only path is skipped like an empty
            // one.
            if (theValue.Length > 0)
            {
                TextStatsItemRecord item = this.GetOrAddTextItem(theValue);
                item.Sessions += 1;
                this.HasChanged = true;
            }
        }

        public override SStatSvc.Stats.DailyTotalStatsRecordBase LoadItem(System.IO.BinaryReader reader)
        {
            TextStatsItemRecord rec = new TextStatsItemRecord();
            rec.Load(reader);
            return rec;
        }
    }
}
