using System;
using SStatSvc.Config;

namespace SStatSvc.LogFiles.Smarter.Lookups
{
    /// <summary>
    /// The lookups of one site: the text of logged fields kept once per month (hosts and the
    /// excluded query items once per site), with the stored records holding their ids. Setting Day
    /// points every lookup at that day; DateTime.MinValue saves and empties them.
    /// </summary>
    public class LookupSupport : IDisposable
    {
        public Lookup_ClientIP ClientIPs;
        public LookupFile_String Usernames;
        public LookupFile_Host Hosts;
        public LookupFile_String URIStems;
        public LookupFile_String ServerDNS;
        public LookupFile_String ClientDNS;
        public LookupFile_String UserAgents;
        public LookupFile_String SiteNames;
        public LookupFile_String ComputerNames;
        public LookupFile_String Referrers;
        public LookupFile_String SpiderBots;
        public LookupFile_QueryItem QueryStringItems;
        public LookupFile_RandomQueryStrings RandomQueryStrings;

        private DateTime day = DateTime.MinValue;

        public LookupSupport(SiteSettings details)
        {
            ClientIPs = new Lookup_ClientIP();
            Usernames = new LookupFile_String(LookupFileStoreMethod.Monthly, details, "RalveLia.Lookup.Usernames", "usernames");
            Hosts = new LookupFile_Host(details);
            URIStems = new LookupFile_String(LookupFileStoreMethod.Monthly, details, "RalveLia.Lookup.URIStems", "uristems");
            ServerDNS = new LookupFile_String(LookupFileStoreMethod.Monthly, details, "RalveLia.Lookup.ServerDNS", "serverdns");
            ClientDNS = new LookupFile_String(LookupFileStoreMethod.Monthly, details, "RalveLia.Lookup.ClientDNS", "clientdns");
            UserAgents = new LookupFile_String(LookupFileStoreMethod.Monthly, details, "RalveLia.Lookup.UserAgents", "useragents");
            SiteNames = new LookupFile_String(LookupFileStoreMethod.Monthly, details, "RalveLia.Lookup.SiteNames", "sitenames");
            ComputerNames = new LookupFile_String(LookupFileStoreMethod.Monthly, details, "RalveLia.Lookup.ComputerNames", "computernames");
            Referrers = new LookupFile_String(LookupFileStoreMethod.Monthly, details, "RalveLia.Lookup.Referrers", "referrers");
            SpiderBots = new LookupFile_String(LookupFileStoreMethod.Monthly, details, "RalveLia.Lookup.SpiderBots", "spiderbots");
            QueryStringItems = new LookupFile_QueryItem(LookupFileStoreMethod.Monthly, details, "RalveLia.Lookup.QueryItems", "queryitems");
            RandomQueryStrings = new LookupFile_RandomQueryStrings(details);
        }

        public DateTime Day
        {
            get { return day; }
            set
            {
                // Every lookup is set, as a stats collector may have moved one to another day.
                day = value;
                ClientIPs.Day = value;
                Usernames.Day = value;
                Hosts.Day = value;
                URIStems.Day = value;
                ServerDNS.Day = value;
                ClientDNS.Day = value;
                UserAgents.Day = value;
                SiteNames.Day = value;
                ComputerNames.Day = value;
                Referrers.Day = value;
                SpiderBots.Day = value;
                QueryStringItems.Day = value;
                RandomQueryStrings.Day = value;
            }
        }

        /// <summary>
        /// The stems lookup, read by id only, as the queries use it.
        /// </summary>
        public static LookupFile_String_ByID GetURIStemLookup_ByID(SiteSettings details)
        {
            return new LookupFile_String_ByID(LookupFileStoreMethod.Monthly, details, "RalveLia.Lookup.URIStems", "uristems");
        }

        public static LookupFile_String_ByID GetUserAgentsLookup_ByID(SiteSettings details)
        {
            return new LookupFile_String_ByID(LookupFileStoreMethod.Monthly, details, "RalveLia.Lookup.UserAgents", "useragents");
        }

        public void Dispose()
        {
            Day = DateTime.MinValue;
        }
    }
}
