/*
 * Builds a daily histogram of session lengths, where each qualifying session adds one to the
 * record for its exact length in seconds.
 */
using System.IO;
using SStatSvc.Config;
using SStatSvc.LogFiles;
using SStatSvc.LogFiles.Smarter;
using SStatSvc.LogFiles.Smarter.Lookups;

namespace SStatSvc.Stats
{
    /// <summary>
    /// A daily stats counter for the length in time of visitor sessions to the
    /// site
    /// </summary>
    public class SessionVisitLengthStatsItem : DailyTotalStatsBase
    {
        public SessionVisitLengthStatsItem(SiteSettings detailsIn) : base(detailsIn, "sessionlengths") { }

        public virtual void ProcessSession(SessionItemRecord theSession, SiteSettings details, LookupFile_String lookupURIs)
        {
            // Sessions with no URI stems or an empty entry file are skipped; a session of 95
            // seconds adds one to the 95 record.
            if (theSession.URIStemPath.Count > 0 && theSession.EntryFile(lookupURIs, details).Length > 0)
            {
                IntStatsItemRecord temp = GetOrAddIntItem(theSession.TotalSessionSeconds);
                temp.Sessions++;
                HasChanged = true;
            }
        }

		public override DailyTotalStatsRecordBase LoadItem(BinaryReader reader)
		{
			IntStatsItemRecord temp = new IntStatsItemRecord();
			temp.Load(reader);
			return temp;
		}
	}
}
