/*
 * Counts spider sessions per entry page in a daily-total store named "spdrentrypages", and reads
 * its records back as spider text items.
 */
using System.IO;
using SStatSvc.Config;
using SStatSvc.LogFiles.Smarter;
using RalveLia.Config.Remoting.Interfaces; using RalveLia.Config.Remoting.POCO;

namespace SStatSvc.Stats
{
    public class EntryPagesStatsItem_Spider : DailyTotalStatsBase
    {

        public EntryPagesStatsItem_Spider(SiteSettings detailsIn) : base(detailsIn, "spdrentrypages") 
        {
        }
        
        /// <summary>
        /// A session whose entry page resolves to an empty string is ignored; otherwise that page's
        /// item for the given spider gains one session and the store is marked changed.
        /// </summary>
        public virtual void ProcessSession(SessionItemRecord theSession, SiteSettings details, LogFiles.Smarter.Lookups.LookupFile_String lookupURIs, int spiderId)
        {
            string thisEntryPage = "";
            thisEntryPage = theSession.EntryPage(lookupURIs, details);
            if (thisEntryPage.Length > 0)
            {
                TextStatsItemRecord_Spider item = GetOrAddTextItem_Spider(thisEntryPage, spiderId);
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
