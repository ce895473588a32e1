/*
 * Collects per-day statistics for spider traffic, with each record looked up by a value and the
 * spider id. Two items take one log hit at a time through Process: one sums hits, page views,
 * sessions and bandwidth per URI stem, and the other also splits bytes in from bytes out and sums
 * time taken. The other two items take one finished session through ProcessSession and count
 * sessions by page-view total and by exit page. Each LoadItem reads back the record type its item
 * fills, and every update sets HasChanged.
 */
using System.IO;

using EvbeDex.Common;
using SStatSvc.LogFiles;
using SStatSvc.LogFiles.Smarter;

namespace SStatSvc.Stats
{
    public class URIStatsItem_Spider : DailyTotalStatsBase
    {
        public URIStatsItem_Spider(Config.SiteSettings detailsIn) : base(detailsIn, "spdruristems") 
        { }

        public override void Process(LogFileEntry logEntry, StatsEntryInfo statsEntry, Hit theHit, SessionItemRecord theSession, Config.SiteSettings details)
        {
            // Responses of 400 and above are skipped, so failed requests add nothing here.
            if (theHit.ProtocolStatus < 400)
            {
                TextStatsItemRecord_Spider theItem;
                theItem = GetOrAddTextItem_Spider(logEntry.URIStem, theHit.SpiderID);
                // A 206 partial response adds no hit or page view, but it still adds its session
                // and bandwidth below.
                if (theHit.ProtocolStatus != 206)
                {
                    theItem.Hits++;
                    if (statsEntry.IsPageView)
                        theItem.PageViews++;
                }
                // A session is counted once per URL, on its first hit to that URL.
                if (theHit.FirstHitOnThisURLForSession)
                    theItem.Sessions++;

                // Bandwidth sums both directions: received plus sent bytes.
                theItem.Bandwidth += logEntry.BytesReceived + logEntry.BytesSent;
                HasChanged = true;
            }
        }

        /// <summary>
        /// Reads one record of the same type that GetOrAddTextItem_Spider returns in Process.
        /// </summary>
        public override DailyTotalStatsRecordBase LoadItem(BinaryReader reader)
        {
            TextStatsItemRecord_Spider item = new TextStatsItemRecord_Spider();
            item.Load(reader);
            return item;
        }
    }

    public class UriOptimizationStatsItem_Spider : DailyTotalStatsBandwidthSplitBase
    {
        public UriOptimizationStatsItem_Spider(Config.SiteSettings detailsIn) : base(detailsIn, "spdrurioptimization") 
        { }

        public override void Process(LogFileEntry logEntry, StatsEntryInfo statsEntry, Hit theHit, SessionItemRecord theSession, Config.SiteSettings details)
        {
            if (theHit.ProtocolStatus < 400)
            {
                UriOptimizationStatsItemRecord_Spider theItem;
                theItem = GetOrAddUriOptimizationItem_Spider(logEntry.URIStem, theHit.SpiderID);
                if (theHit.ProtocolStatus != 206)
                {
                    theItem.Hits += 1;
                    if (statsEntry.IsPageView)
                        theItem.PageViews += 1;
                }
                if (theHit.FirstHitOnThisURLForSession)
                    theItem.Sessions += 1;

                // Unlike URIStatsItem_Spider, bytes in, bytes out and time taken are kept apart
                // here.
                theItem.BandwidthIn += logEntry.BytesReceived;
                theItem.BandwidthOut += logEntry.BytesSent;
                theItem.timeTakenMS += logEntry.TimeTakenMS;
                HasChanged = true;
            }            
        }

        public override DailyTotalStatsBandwidthSplitRecordBase LoadItem(BinaryReader reader)
        {
            UriOptimizationStatsItemRecord_Spider item = new UriOptimizationStatsItemRecord_Spider();
            item.Load(reader);
            return item;
        }
    }

    public class SessionPageViewsStatsItem_Spider : DailyTotalStatsBase
    {
        public SessionPageViewsStatsItem_Spider(Config.SiteSettings detailsIn)
            : base(detailsIn, "spdrsessionpageviews") { }

        public virtual void ProcessSession(LogFiles.Smarter.SessionItemRecord theSession, Config.SiteSettings details, LogFiles.Smarter.Lookups.LookupFile_String lookupURIs, int spiderId)
        {
            int pageViews = 0;
            // Only sessions with at least one URI and a non-empty entry file are counted. The
            // page-view total is the key, so a session with 3 page views adds one session under
            // key 3.
            if ((theSession.URIStemPath.Count > 0) && (theSession.EntryFile(lookupURIs, details).Length > 0))
            {
                pageViews = theSession.TotalPageViews(lookupURIs, details);
                IntStatsItemRecord_Spider theItem = GetOrAddIntItem_Spider(pageViews, spiderId);
                theItem.Sessions++;
                HasChanged = true;
            }
        }

        public override DailyTotalStatsRecordBase LoadItem(BinaryReader reader)
        {
            IntStatsItemRecord_Spider item = new IntStatsItemRecord_Spider();
            item.Load(reader);
            return item;
        }
    }

    public class ExitPagesStatsItem_Spider : DailyTotalStatsBase
    {
        public ExitPagesStatsItem_Spider(Config.SiteSettings detailsIn)
            : base(detailsIn, "spdrexitpages") { }

        public virtual void ProcessSession(LogFiles.Smarter.SessionItemRecord theSession, Config.SiteSettings details, LogFiles.Smarter.Lookups.LookupFile_String lookupURIs, int spiderId)
        {
            string exitURL = "";
            exitURL = theSession.ExitPage(lookupURIs, details);
            // Sessions with no exit page, meaning an empty string, are not counted.
            if (exitURL.Length > 0)
            {
                TextStatsItemRecord_Spider theItem = GetOrAddTextItem_Spider(exitURL, spiderId);
                theItem.Sessions++;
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
