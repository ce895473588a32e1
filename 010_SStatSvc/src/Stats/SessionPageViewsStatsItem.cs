/*
 * Builds a histogram of page views per session under "sessionpageviews": each qualifying session
 * adds one to the integer record for its TotalPageViews, and LoadItem reads those integer records
 * back.
 */
using SStatSvc.LogFiles.Smarter;
using SStatSvc.LogFiles.Smarter.Lookups;

namespace SStatSvc.Stats
{
    public class SessionPageViewsStatsItem : DailyTotalStatsBase
    {
        public SessionPageViewsStatsItem(SStatSvc.Config.SiteSettings detailsIn)
            : base(detailsIn, "sessionpageviews")
        {
        }

        public virtual void ProcessSession(SessionItemRecord theSession, SStatSvc.Config.SiteSettings details, LookupFile_String lookupURIs)
        {
            int theValue = 0;
            // Only sessions with at least one URI stem and a non-empty entry file count; a session
            // with 3 page views adds one to the record for 3.
            if (theSession.URIStemPath.Count > 0 && theSession.EntryFile(lookupURIs, details).Length > 0)
            {
                theValue = theSession.TotalPageViews(lookupURIs, details);
                IntStatsItemRecord item = this.GetOrAddIntItem(theValue);
                item.Sessions += 1;
                this.HasChanged = true;
            }
        }

        public override SStatSvc.Stats.DailyTotalStatsRecordBase LoadItem(System.IO.BinaryReader reader)
        {
            IntStatsItemRecord rec = new IntStatsItemRecord();
            rec.Load(reader);
            return rec;
        }
    }
}
