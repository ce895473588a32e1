/*
 * Keeps daily spider-traffic totals per client IP under the "spdrclientips" name, keyed by the IP
 * converted to a long. Process skips error responses, then finds or creates the record in
 * WrapperLookup, adds to it, and sets HasChanged. LoadItem reads saved records back one at a time.
 */
using System;
using System.IO;
using SStatSvc.Config;
using SStatSvc.LogFiles;
using SStatSvc.Utility;
using SStatSvc.LogFiles.Smarter;

namespace SStatSvc.Stats
{
    /// <summary>
    /// Stats record for a clients IP
    /// </summary>
    public class ClientIPStatsItem_Spider : DailyTotalStatsBase
    {
        public ClientIPStatsItem_Spider(SiteSettings detailsIn)
            : base(detailsIn, "spdrclientips")
        {
        }

        public override void Process(LogFileEntry logEntry, StatsEntryInfo statsEntry, Hit theHit, SessionItemRecord theSession, SiteSettings details)
        {
            // Responses with status 400 or higher add nothing at all, not even bandwidth.
            if (theHit.ProtocolStatus >= 400) return; // If we got this far but the protocol status was an error, the page was probably custom error or file not found, so don't record

            ClientIPStatsItemRecord_Spider tempRecord;

            long ipLongValue = ConvertIPStringToLong(logEntry.ClientIP);

            if (WrapperLookup.ContainsKey(ipLongValue))
            {
                tempRecord = (ClientIPStatsItemRecord_Spider)WrapperLookup[ipLongValue];
            }
            else
            {
                tempRecord = new ClientIPStatsItemRecord_Spider();
                // The spider ID comes from the hit that creates the record, and later hits from
                // the same IP do not change it.
                tempRecord.SpiderID = theHit.SpiderID;
                tempRecord.ClientIP = ipLongValue; // Convert IP to long for space savings
                WrapperLookup[ipLongValue] = tempRecord;
            }

            // A 206 response still counts toward sessions and bandwidth below.
            if (theHit.ProtocolStatus != 206) // 206 = partial transfer
            {
                tempRecord.Hits += 1;
                // Page views are decided from the URI stem by Hit.IsPageView, not from statsEntry.
                if (Hit.IsPageView(logEntry.URIStem, details))
                    tempRecord.PageViews += 1;
            }
            if (statsEntry.IsNewSession)
                tempRecord.Sessions += 1;
            tempRecord.Bandwidth += logEntry.BytesReceived + logEntry.BytesSent;

            HasChanged = true;
        }

        public long ConvertIPStringToLong(string ip)
        {
            long retVal = 0;
            long tempVal = 0;
            try
            {
                int dotCount = 0;
                foreach (char chr in ip)
                {
                    if (chr == '.')
                    {
                        // The octet just finished is shifted once per dot already seen before it
                        // is added.
                        for (int i = 1; i <= dotCount; i++)
                        {
                            tempVal = tempVal * 256;
                        }
                        retVal += tempVal;
                        dotCount += 1;
                        tempVal = 0;
                    }
                    else if (chr >= '0' && chr <= '9')
                    {
                        tempVal = tempVal * 10;
                        tempVal += chr - 48;
                    }
                    else
                        return EvbeDex.Common.ConvertHelper.IPToLong(SStatSvc.LogFiles.Smarter.Lookups.DNSCache.Resolve(ip)); // this is a host name?
                }
                // The last octet has no dot after it, so it is shifted and added here.
                for (int i = 1; i <= dotCount; i++)
                {
                    tempVal = tempVal * 256;
                }
                retVal += tempVal;
                return retVal;
            }
            catch
            {
                // Any exception during the manual parse also falls back to the DNS resolve path.
                return EvbeDex.Common.ConvertHelper.IPToLong(SStatSvc.LogFiles.Smarter.Lookups.DNSCache.Resolve(ip));
            }
        }

        /// <summary>
        /// Reads one spider IP record from the stream using the record's own Load.
        /// </summary>
        public override DailyTotalStatsRecordBase LoadItem(BinaryReader reader)
        {
            ClientIPStatsItemRecord_Spider temp = new ClientIPStatsItemRecord_Spider();
            temp.Load(reader);
            return temp;
        }
    }
}
