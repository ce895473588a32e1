/*
 * Keeps daily totals per spider user agent under the "spdruseragents" name. Each processed hit
 * updates the record keyed by user-agent text and spider ID.
 */
namespace SStatSvc.Stats
{
    public class UserAgentStatsItem_Spider : DailyTotalStatsBase
    {
        #region Constructor
        public UserAgentStatsItem_Spider(Config.SiteSettings detailsIn)
            : base(detailsIn, "spdruseragents")
        {
        }
        #endregion

        #region Overrides of DailyTotalStatsBase class
        public override void Process(LogFiles.LogFileEntry logEntry, StatsEntryInfo statsEntry, LogFiles.Smarter.Hit theHit, 
            LogFiles.Smarter.SessionItemRecord theSession, Config.SiteSettings details)
        {
            // Statuses of 400 and above add nothing.
            if (theHit.ProtocolStatus >= 400)
                return;


            TextStatsItemRecord_Spider theItem = GetOrAddTextItem_Spider(logEntry.UserAgent, theHit.SpiderID);
            // A 206 partial response adds no hit or page view, but still counts toward sessions
            // and bandwidth.
            if (theHit.ProtocolStatus != 206)
            {
                theItem.Hits++;

                if (statsEntry.IsPageView)
                    theItem.PageViews++;
            }

            if (statsEntry.IsNewSession)
                theItem.Sessions++;
            // Bandwidth adds bytes received and sent, so a request of 500 bytes with a response of
            // 2000 adds 2500.
            theItem.Bandwidth += logEntry.BytesReceived + logEntry.BytesSent;

            HasChanged = true;
        }
        #endregion

        #region Methods

        /// <summary>
        /// This function loads a record from a Stream into a item object
        /// </summary>
        /// <returns>DailyTotalStatsRecordBase</returns>
        public override DailyTotalStatsRecordBase LoadItem(System.IO.BinaryReader reader)
        {
            // Records are read back as the spider record type, matching what Process creates.
            TextStatsItemRecord_Spider theRecord = new TextStatsItemRecord_Spider();
            theRecord.Load(reader);
            return theRecord;
        }
        #endregion

    }
}
