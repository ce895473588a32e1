/*
 * Counts daily hits, page views, sessions and bandwidth per username, keyed by the user name text
 * of each log entry.
 */
using System.IO;
using SStatSvc.Config;
using SStatSvc.LogFiles;

namespace SStatSvc.Stats
{
    /// <summary>
    /// A daily stats counter for the usernames of users viewing the site
    /// </summary>
    public class UsernameStatsItem : DailyTotalStatsBase
    {
        public UsernameStatsItem(SiteSettings detailsIn) : base(detailsIn, "usernames")		{			}
        
        public override void Process(LogFileEntry logEntry, StatsEntryInfo statsEntry, SStatSvc.LogFiles.Smarter.Hit theHit, SStatSvc.LogFiles.Smarter.SessionItemRecord theSession, SiteSettings details)
        {
            // Responses of 400 and above are ignored; a 206 response adds bandwidth and sessions
            // but no hit or page view.
            if (theHit.ProtocolStatus < 400)
            {
                TextStatsItemRecord temp = this.GetOrAddTextItem(logEntry.UserName);
                if (theHit.ProtocolStatus != 206)
                {
                    temp.Hits++;
                    if (statsEntry.IsPageView)
                    {
                        temp.PageViews++;
                    }
                }

                // Sessions count on IsNewSession, not on the first page of a session as the spider
                // referrer counter does.
                if (statsEntry.IsNewSession)
                {
                    temp.Sessions++;
                }
                temp.Bandwidth += logEntry.BytesReceived + logEntry.BytesSent;
                this.HasChanged = true;
            }
        }

		public override DailyTotalStatsRecordBase LoadItem(BinaryReader reader)
		{
			TextStatsItemRecord temp = new TextStatsItemRecord();
			temp.Load(reader);
			return temp;
		}
	}
}
