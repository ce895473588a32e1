/*
 * Builds a per-spider histogram of session lengths under "spdrsessionlengths": each qualifying
 * session adds one to the integer record for its TotalSessionSeconds and the spiderId passed in,
 * and LoadItem reads those records back.
 */
using SStatSvc.LogFiles.Smarter;
using SStatSvc.LogFiles.Smarter.Lookups;

namespace SStatSvc.Stats
{
    public class SessionVisitLengthStatsItem_Spider : DailyTotalStatsBase
    {
        public SessionVisitLengthStatsItem_Spider(SStatSvc.Config.SiteSettings detailsIn)
            : base(detailsIn, "spdrsessionlengths")
        {
        }

        public virtual void ProcessSession(SessionItemRecord theSession, SStatSvc.Config.SiteSettings details, LookupFile_String lookupURIs, int spiderId)
        {
            // Same filter as the page-view histogram: the session needs at least one URI stem and
            // a non-empty entry file.
            if (theSession.URIStemPath.Count > 0 && theSession.EntryFile(lookupURIs, details).Length > 0)
            {
                IntStatsItemRecord_Spider item = this.GetOrAddIntItem_Spider(theSession.TotalSessionSeconds, spiderId);
                item.Sessions += 1;
                this.HasChanged = true;
            }
        }

        public override SStatSvc.Stats.DailyTotalStatsRecordBase LoadItem(System.IO.BinaryReader reader)
        {
            IntStatsItemRecord_Spider rec = new IntStatsItemRecord_Spider();
            rec.Load(reader);
            return rec;
        }
    }
}
