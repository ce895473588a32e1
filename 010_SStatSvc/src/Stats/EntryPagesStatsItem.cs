/*
 * Counts sessions per entry page under the "entrypages" stats name: each session adds one to the
 * text record keyed by the value its EntryPage returns, and LoadItem reads those text records back
 * from a binary stream.
 */
using SStatSvc.LogFiles.Smarter;
using SStatSvc.LogFiles.Smarter.Lookups;

namespace SStatSvc.Stats
{
    public class EntryPagesStatsItem : DailyTotalStatsBase
    {
        public EntryPagesStatsItem(SStatSvc.Config.SiteSettings detailsIn)
            : base(detailsIn, "entrypages")
        {
        }

        public virtual void ProcessSession(SessionItemRecord theSession, SStatSvc.Config.SiteSettings details, LookupFile_String lookupURIs)
        {
            string theValue = "";
            theValue = theSession.EntryPage(lookupURIs, details);
            // A session with an empty entry page value is not counted and does not set HasChanged.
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
