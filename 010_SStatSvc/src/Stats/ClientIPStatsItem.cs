/*
 * Keeps daily per-client-IP totals of hits, page views, sessions and bandwidth. Process keys each
 * record by the client address converted to a long, creating it in WrapperLookup on first sight
 * and setting HasChanged. LoadItem rebuilds one record from a binary stream.
 */
using ICSharpCode.SharpZipLib.GZip;
using System.IO;
using SStatSvc.LogFiles;
using SStatSvc.LogFiles.Smarter;
using SStatSvc.LogFiles.Smarter.Lookups;
using EvbeDex.Common;

namespace SStatSvc.Stats
{
    public class ClientIPStatsItem : DailyTotalStatsBase
    {
        #region Constructor
        public ClientIPStatsItem(SStatSvc.Config.SiteSettings detailsIn) : base(detailsIn, "clientips")
        {
        }
        #endregion

        #region Processing
        public override void Process(SStatSvc.LogFiles.LogFileEntry logEntry, StatsEntryInfo statsEntry, SStatSvc.LogFiles.Smarter.Hit theHit, SStatSvc.LogFiles.Smarter.SessionItemRecord theSession, SStatSvc.Config.SiteSettings details)
        {
            // Only responses below 400 are counted, so error hits never create a record.
            if (theHit.ProtocolStatus < 400)
            {
                ClientIPStatsItemRecord rec;
                long ip = ConvertIPStringToLong(logEntry.ClientIP);

                if (WrapperLookup.ContainsKey(ip))
                    rec = (ClientIPStatsItemRecord)WrapperLookup[ip];
                else
                {
                    rec = new ClientIPStatsItemRecord();
                    rec.ClientIP = ip;
                    WrapperLookup[ip] = rec;
                }
                // A 206 partial-content response adds no hit or page view, but it still counts
                // toward sessions and bandwidth below.
                if (theHit.ProtocolStatus != 206)
                {
                    rec.Hits++;

                    if (Hit.IsPageView(logEntry.URIStem, details))
                        rec.PageViews++;
                }
                if (statsEntry.IsNewSession)
                    rec.Sessions++;

                // Bandwidth is both directions combined.
                rec.Bandwidth += logEntry.BytesReceived + logEntry.BytesSent;
                HasChanged = true;
            }
        }
        #endregion

        #region HelperFunctions
        public long ConvertIPStringToLong(string ip)
        {
            long rVal = 0;
            long hexVal = 0;
            int currentSection = 0;
            int position;
            int i;
            char currentChar;

            try
            {
                for (position = 0; position < ip.Length; position++)
                {
                    currentChar = ip[position];
                    if (currentChar == '.')
                    {
                        // Scales the finished section by 256 once per preceding section.
                        for (i = 1; i <= currentSection; i++)
                            hexVal *= 256;
                        rVal += hexVal;
                        currentSection++;
                        hexVal = 0;
                    }
                    else
                    {
                        if ((currentChar >= '0') && (currentChar <= '9'))
                        {
                            hexVal *= 10L;
                            hexVal += (currentChar - '0');
                        }
                        else //possible dns name
                            return ConvertHelper.IPToLong(DNSCache.Resolve(ip));
                    }
                }
                // The last section has no trailing dot, so it is weighted and added here.
                for (i = 1; i <= currentSection; i++)
                    hexVal *= 256;
                rVal += hexVal;
                return rVal;
            }
            catch
            {
                // Any exception during parsing falls back to the same DNS lookup path.
                return ConvertHelper.IPToLong(DNSCache.Resolve(ip));
            }
        }
        #endregion

        #region LoadItem
        public override DailyTotalStatsRecordBase LoadItem(BinaryReader reader)
        {
            ClientIPStatsItemRecord rec = new ClientIPStatsItemRecord();
            rec.Load(reader);
            return rec;
        }
        #endregion
    }
}
