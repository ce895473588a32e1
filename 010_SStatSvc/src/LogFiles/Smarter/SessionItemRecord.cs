/*
 * Holds one visitor session for a day: IDs for the client, agent, host and related lookups, begin
 * and end times, bandwidth, and the ordered path of requested URI stems with their query-string
 * pieces. AddToSession grows the session one hit at a time. The PathString, EntryPage, ExitPage
 * and TotalPageViews methods read the path back; each comes in two overloads for the two lookup
 * types, which turn a stem ID into text when no string was kept. URIStemPath, URIStemPathStrings
 * and URIStemQueryItems are parallel lists indexed by hit position. Save and Load use one fixed
 * binary field order that must stay matched.
 */
using System;
using System.Runtime.InteropServices;
using System.Collections;
using System.Text;
using System.IO;
using System.Collections.Generic;
using System.Globalization;
using System.Diagnostics;
using SStatSvc.LogFiles.Smarter.Lookups;

namespace SStatSvc.LogFiles.Smarter
{
    /// <summary>
    /// Represents a record of a user session for a specific date.  This is used for
    /// recording all user sessions for a particular day.
    /// </summary>
    public class SessionItemRecord : Utility.ItemRecordBase, IComparable
    {
        #region --- Members ---
        private const int RecordSizeWithoutCookie = 76;
        public long SessionID;					// Id's this session for storage in the log files
        public long ClientIPID = -1;				// ID (hash in EvbeDex Log File)
        public int UserAgentID = -1;				// ID				
        public int HostID = -1;				// ID (starting URIStem in RalveLia Log File)
        public int ServerDNSID = -1;
        public int ClientDNSID = -1;
        public long ServerIPVal;
        public short ServerPort;
        public int SiteNameID = -1;
        public int ComputerNameID = -1;
        public int InitialReferrerIndex = -1;
        public DateTime SessionBegin;				// Begin timestamp of the session in local time
        public DateTime SessionEnd;					// End timestamp of the session in local time
        private string _firstCookie = string.Empty;
        /// <summary>
        /// Values longer than 1000 characters are cut to their first 1000; a null value throws on
        /// the Length check.
        /// </summary>
        public string FirstCookie
        {
            get { return _firstCookie; }
            set
            {
                if (value.Length > 1000)
                    _firstCookie = value.Substring(0,1000);
                else
                    _firstCookie = value;
            }
        }
        public int VisitorID = -1;
        public ArrayList URIStemPath = new ArrayList();						// Path of URIStems requested in this session
        public ArrayList URIStemQueryItems = new ArrayList();
        public ArrayList URIStemPathStrings = new ArrayList();
        /// <summary>
        /// Records the stem IDs already in the path, so checking for a first hit on a URL is a
        /// constant-time lookup; Load rebuilds it.
        /// </summary>
        private Dictionary<int, bool> URIStemPathQuickLookup = new Dictionary<int,bool>(15);
        public long Bandwidth;
        public bool isActive = true;

        public bool processed;
        public Hashtable htFirstHits;
        #endregion

        #region --- Methods and Properties ---
        public SessionItemRecord()
        {
        }
        /// <summary>
        /// Formats SessionBegin with the current culture, while SessionIdString uses the host ID
        /// and the invariant culture.
        /// </summary>
        public string Key
        {
            get { return string.Format("{0}:{1}:{2}", ClientIPID, SessionBegin, UserAgentID); }
        }
        public int TotalSessionSeconds
        {
            // Whole seconds plus 3. A session whose begin and end are in the same second gives 3;
            // a 10.7-second span gives 13.
            get { return (int)SessionEnd.Subtract(SessionBegin).TotalSeconds + 3; }
        }
        public string SessionIdString
        {
            get { return string.Format(CultureInfo.InvariantCulture, "{0}|{1}|{2}", ClientIPID, UserAgentID, HostID); }
        }
        public bool IsValidSession
        {
            get { return URIStemPath.Count > 0; }        // A valid session should always have at least 1 hit to mark as a session
        }
        /// <summary>
        /// Sorting uses this to put the earliest-starting session first; comparing with a different
        /// type throws InvalidCastException.
        /// </summary>
        public int CompareTo(object obj)
        {
            SessionItemRecord item = (SessionItemRecord)obj;
            return SessionBegin.CompareTo(item.SessionBegin);
        }
        /// <summary>
        /// A hit belongs to the session from SessionBegin inclusive up to SessionEnd plus the
        /// timeout, exclusive. With an end of 10:00 and a timeout of 30, a hit at 10:29 is in the
        /// session and a hit at 10:30 is not.
        /// </summary>
        public bool IsInSession(Hit theHit, int minuteTimeout)
        {
            return (theHit.LogTime >= SessionBegin && theHit.LogTime < SessionEnd.AddMinutes(minuteTimeout));
        }
        /// <summary>
        /// Lists at most 10 page views separated by "&lt;BR&gt;". Excluded files are skipped,
        /// default-document trimming is applied, and a repeat of the previous listed URI is
        /// dropped. For example, the path /a, /a, /b gives "/a&lt;BR&gt;/b" when both count as page
        /// views.
        /// </summary>
        public string PathString(LookupFile_String_ByID lookupURIs, Config.SiteSettings details)
        {
            StringBuilder sb = new StringBuilder();
            string uri;
            string lastUri = string.Empty;
            int numAdded = 0;
            int pathIndex = 0;
            string lastPageView = string.Empty;
            foreach(int val in URIStemPath)
            {
                uri = (string)URIStemPathStrings[pathIndex];
                // An empty stored string means the text was not kept, such as after Load, so it is
                // fetched by stem ID.
                if (uri.Length == 0)
                    uri = lookupURIs.GetValue(val);
                if (lastPageView.Length == 0 && uri.Length > 0)
                    lastPageView = uri;

                if (Hit.IsPageView(uri, details) && !details.ExcludeFile(uri))
                {
                    uri = Hit.TrimDefaultDocuments(uri, details);
                    if (lastUri != uri)
                    {
                        ++numAdded;
                        // Stops at the eleventh distinct page view, so the result never holds more
                        // than 10.
                        if (numAdded > 10)
                            break;

                        if (sb.Length > 0)
                            sb.Append("<BR>");
                        sb.Append(uri);
                        lastUri = uri;
                    }
                }
                ++pathIndex;
            }
            return sb.ToString();
        }
        /// <summary>
        /// Works the same way as the other PathString overload, using the other lookup type.
        /// </summary>
        public string PathString(LookupFile_String lookupURIs, Config.SiteSettings details)
        {
            StringBuilder sb = new StringBuilder();
            string uri;
            string lastUri = string.Empty;
            int numAdded = 0;
            int pathIndex = 0;
            string lastPageView = string.Empty;
            foreach (int val in URIStemPath)
            {
                uri = (string)URIStemPathStrings[pathIndex];
                if (uri.Length == 0)
                    uri = lookupURIs.GetValue(val);
                if (lastPageView.Length == 0 && uri.Length > 0)
                    lastPageView = uri;

                if (Hit.IsPageView(uri, details) && !details.ExcludeFile(uri))
                {
                    uri = Hit.TrimDefaultDocuments(uri, details);
                    if (lastUri != uri)
                    {
                        ++numAdded;
                        if (numAdded > 10)
                            break;

                        if (sb.Length > 0)
                            sb.Append("<BR>");
                        sb.Append(uri);
                        lastUri = uri;
                    }
                }
                ++pathIndex;
            }
            return sb.ToString();
        }
        /// <summary>
        /// Returns the first page view that is not excluded, untrimmed, or "" when there is none.
        /// </summary>
        public string EntryPage(LookupFile_String_ByID lookupURIs, Config.SiteSettings details)
        {
            string thisUri;
            int index = 0;
            foreach (int val in URIStemPath)
            {
                thisUri = (string)URIStemPathStrings[index];
                if (thisUri.Length == 0)
                    thisUri = lookupURIs.GetValue(val);
                if (Hit.IsPageView(thisUri, details) && !details.ExcludeFile(thisUri))
                    return thisUri;
                ++index;
            }
            return "";
        }
        public string EntryPage(LookupFile_String lookupURIs, Config.SiteSettings details)
        {
            string thisUri;
            int index = 0;
            foreach (int val in URIStemPath)
            {
                thisUri = (string)URIStemPathStrings[index];
                if (thisUri.Length == 0)
                    thisUri = lookupURIs.GetValue(val);
                if (Hit.IsPageView(thisUri, details) && !details.ExcludeFile(thisUri))
                    return thisUri;
                ++index;
            }
            return "";
        }
        /// <summary>
        /// Returns the stem ID instead of the text, and 0 when no page view qualifies.
        /// </summary>
        public int EntryPageID(LookupFile_String_ByID lookupURIs, Config.SiteSettings details)
        {
            string thisUri;
            int index = 0;            
            foreach (int val in URIStemPath)
            {
                thisUri = (string)URIStemPathStrings[index];
                if (thisUri.Length == 0)
                    thisUri = lookupURIs.GetValue(val);
                if (Hit.IsPageView(thisUri, details) && !details.ExcludeFile(thisUri))
                    return val;
                ++index;
            }
            return 0;
        }
        /// <summary>
        /// Unlike EntryPage, accepts the first non-excluded URI of any kind, not only page views.
        /// </summary>
        public string EntryFile(LookupFile_String lookupURIs, Config.SiteSettings details)
        {
            int index = 0;
            string thisUri;
            foreach (int val in URIStemPath)
            {
                thisUri = (string)URIStemPathStrings[index];
                if (thisUri.Length == 0)
                    thisUri = lookupURIs.GetValue(val);
                if (!details.ExcludeFile(thisUri))
                    return thisUri;
                ++index;
            }
            return "";
        }
        public string EntryFile(LookupFile_String_ByID lookupURIs, Config.SiteSettings details)
        {
            int index = 0;
            string thisUri;
            foreach (int val in URIStemPath)
            {
                thisUri = (string)URIStemPathStrings[index];
                if (thisUri.Length == 0)
                    thisUri = lookupURIs.GetValue(val);
                if (!details.ExcludeFile(thisUri))
                    return thisUri;
                ++index;
            }
            return "";
        }
        /// <summary>
        /// Scans the path from its end, so the last qualifying page view is returned.
        /// </summary>
        public string ExitPage(LookupFile_String lookupURIs, Config.SiteSettings details)
        {
            int uriId;
            string uri;
            for (int i = URIStemPath.Count-1; i >= 0; --i)
            {
                uri = (string)URIStemPathStrings[i];
                if (uri.Length == 0)
                {
                    uriId = (int)URIStemPath[i];
                    uri = lookupURIs.GetValue(uriId);
                }
                if (Hit.IsPageView(uri, details) && !details.ExcludeFile(uri))
                    return uri;
            }
            return "";
        }
        public string ExitPage(LookupFile_String_ByID lookupURIs, Config.SiteSettings details)
        {
            int uriId;
            string uri;
            for (int i = URIStemPath.Count - 1; i >= 0; --i)
            {
                uri = (string)URIStemPathStrings[i];
                if (uri.Length == 0)
                {
                    uriId = (int)URIStemPath[i];
                    uri = lookupURIs.GetValue(uriId);
                }
                if (Hit.IsPageView(uri, details) && !details.ExcludeFile(uri))
                    return uri;
            }
            return "";
        }
        /// <summary>
        /// Unlike PathString, counts every qualifying hit, including repeats. It also tolerates a
        /// missing or shorter string list and a null lookup.
        /// </summary>
        public int TotalPageViews(LookupFile_String_ByID lookupURIs, Config.SiteSettings details)
        {
            string uri;
            int numPageViews = 0;
            int index = 0;
            foreach (int val in URIStemPath)
            {
                if (URIStemPathStrings != null && URIStemPathStrings.Count > index)
                    uri = (string)URIStemPathStrings[index];
                else
                    uri = string.Empty;
                if (uri.Length == 0 && lookupURIs != null)
                    uri = lookupURIs.GetValue(val);
                if (Hit.IsPageView(uri, details) && !details.ExcludeFile(uri))
                    ++numPageViews;
                ++index;
            }
            return numPageViews;
        }
        public int TotalPageViews(LookupFile_String lookupURIs, Config.SiteSettings details)
        {
            string uri;
            int numPageViews = 0;
            int index = 0;
            foreach (int val in URIStemPath)
            {
                if (URIStemPathStrings != null && URIStemPathStrings.Count > index)
                    uri = (string)URIStemPathStrings[index];
                else
                    uri = string.Empty;
                if (uri.Length == 0 && lookupURIs != null)
                    uri = lookupURIs.GetValue(val);
                if (Hit.IsPageView(uri, details) && !details.ExcludeFile(uri))
                    ++numPageViews;
                ++index;
            }
            return numPageViews;
        }
        /// <summary>
        /// A "session tick" is a uriStem that has not been seen before in this session.
        /// </summary>
        private bool IsSessionTick(int uriStemId)
        {
            return (!URIStemPathQuickLookup.ContainsKey(uriStemId));
        }
        /// <summary>
        /// Works with Clear: a SessionBegin of MinValue marks an empty session, so the first hit
        /// sets the begin time. The first-hit flag is set for every hit, but only hits with status
        /// below 400 enter the path and mark their stem as seen, so a later successful hit on a URL
        /// that earlier failed still counts as first. Every hit extends SessionEnd and adds to
        /// Bandwidth.
        /// </summary>
        public void AddToSession(Hit theHit, string uriStem, LookupSupport lookup, Config.SiteSettings details)
        {
            if (SessionBegin == DateTime.MinValue)
                SessionBegin = theHit.LogTime;
            if (IsSessionTick(theHit.URIStemID))
                theHit.FirstHitOnThisURLForSession = true;
            else
                theHit.FirstHitOnThisURLForSession = false;

            if (theHit.ProtocolStatus < 400)
            {
                // ArrayList.Add returns the new position, which becomes the hit's index for
                // MakeURIQuery.
                theHit.SessionHitIndex = URIStemPath.Add(theHit.URIStemID);
                URIStemPathStrings.Add(uriStem);
                URIStemPathQuickLookup[theHit.URIStemID] = true;
                // "a=1&b=2" splits into two pieces; an empty query splits into one empty piece,
                // which is replaced with no pieces.
                string[] arPieces = theHit._URIQuery.Split('&');
                if (arPieces.Length == 1 && arPieces[0].Length == 0)
                    arPieces = new string[0];
                int[] queryPieces = new int[arPieces.Length];
                for (int i = 0; i < arPieces.Length; ++i)
                {
                    // Only the name before the first '=' is checked. A name listed as random is
                    // not stored, and its slot in queryPieces stays 0.
                    if (lookup.RandomQueryStrings.GetIndexNoAdd(arPieces[i].Split(new char[]{'='}, 2)[0]) == -1)
                    {
                        queryPieces[i] = lookup.QueryStringItems.GetIndex(arPieces[i]);
                        // Runs the random-item scan once at each multiple of 10000 above 20000,
                        // starting at 30000. LastItemCount stops it from running again at the same
                        // count. For example, a count of 30000 with LastItemCount 20000 runs the
                        // scan and sets LastItemCount to 30000.
                        if (lookup.QueryStringItems.ItemCount % 10000 == 0 && lookup.QueryStringItems.ItemCount > 20000 && lookup.QueryStringItems.LastItemCount != lookup.QueryStringItems.ItemCount)
                        {
                            lookup.QueryStringItems.LastItemCount = lookup.QueryStringItems.ItemCount;
                            string[] ignoreItems = lookup.QueryStringItems.IdentifyRandomQueryItems(LookupFile_QueryItem.DefaultRandomElementThreshold);
                            foreach (string ignore in ignoreItems)
                            {
                                // GetIndexNoAdd returning -1 and then GetIndex adding the name
                                // together mean the warning goes out once per newly detected name.
                                if (-1 == lookup.RandomQueryStrings.GetIndexNoAdd(ignore) &&
                                    -1 != lookup.RandomQueryStrings.GetIndex(ignore))
                                {
                                    string warning = string.Format("A random querystring element named \"{0}\" has been auto-detected in site {1} of server {2}.  In order to conserve memory, the querystring element will be automatically removed from all log importing in the future.\r\n \r\nAuto-detection of random querystring items in web site logs is a new feature that has been added to RalveLia to help minimize the memory footprint of sites that include online chat pages or anti-caching measures.  In most cases, this warning can be safely ignored and simply saved for your records.  There may be cases, however, when you decide you need RalveLia to track that querystring item after all.  If this is the case, use the instructions below.\r\n \r\nTo reenable this querystring element, go to {3} in notepad and place '!' characters around the item.  In this case, change \"{0}\" to \"!{0}!\".  From that point on, the importer will never auto-exclude that querystring item again.", ignore, lookup.RandomQueryStrings.details.SiteID, Utility.Constants.MachineName, lookup.RandomQueryStrings.GetFilename());
                                    Utility.Log.Trace(warning);
                                    // An email is sent only when an error address is set; the last
                                    // argument is a key built from the site ID and the item name.
                                    if (Config.ServerSettings.Settings.ErrorEmail.Length > 0)
                                        Config.ServerSettings.Settings.SendErrorEmail(string.Format("RalveLia: Random querystring item \"{0}\" detected in site {1}", ignore, lookup.RandomQueryStrings.details.SiteID), warning, string.Format("autoquerystring{0}_{1}", lookup.RandomQueryStrings.details.SiteID, ignore));
                                    // Saves the updated random-name list right away.
                                    lookup.RandomQueryStrings.ForceSave();
                                }
                            }
                        }
                    }
                }
                URIStemQueryItems.Add(queryPieces);
            }
            if (theHit.LogTime > SessionEnd)
                SessionEnd = theHit.LogTime;
            Bandwidth += theHit.BytesReceived + theHit.BytesSent;
        }
        /// <summary>
        /// Rebuilds a query such as "?a=1&amp;b=2" from the stored piece IDs for the hit at index.
        /// It returns "" for -1, for an out-of-range index or when there are no pieces.
        /// </summary>
        public string MakeURIQuery(int index, LookupSupport lookup)
        {
            StringBuilder sb = new StringBuilder();
            int[] theQueryItems;
            bool firstAdd = true;
            if (index == -1 || index >= URIStemQueryItems.Count)
                return "";
            theQueryItems = (int [])URIStemQueryItems[index];
            foreach (int theIndex in theQueryItems)
            {
                if (firstAdd)
                {
                    sb.Append('?');
                    firstAdd = false;
                }
                else
                    sb.Append('&');
                sb.Append(lookup.QueryStringItems.GetValue(theIndex));
            }
            return sb.ToString();
        }
        public override void Save(BinaryWriter writer)
        {
            // A size prefix of 77 plus the cookie length comes first, then every field in the
            // order Load reads them. Times are stored as file times. Stem strings are not stored.
            writer.Write(77 + FirstCookie.Length);        // Note: +number is amount of overhead of a string (not the string itself)
            writer.Write(ClientIPID);
            writer.Write(HostID);
            writer.Write(ServerDNSID);
            writer.Write(ClientDNSID);
            writer.Write(UserAgentID);
            writer.Write(SiteNameID);
            writer.Write(ComputerNameID);
            writer.Write(InitialReferrerIndex);
            writer.Write(SessionID);
            writer.Write(ServerIPVal);
            writer.Write(ServerPort);
            writer.Write(VisitorID);
            writer.Write(SessionBegin.ToFileTime());
            writer.Write(SessionEnd.ToFileTime());
            writer.Write(FirstCookie);
            writer.Write(isActive);
            writer.Write(URIStemPath.Count);
            // Each path step writes its stem ID, then its number of query pieces, then the piece
            // IDs.
            for (int i = 0; i < URIStemPath.Count; ++i)
            {
                writer.Write((int)URIStemPath[i]);
                int[] qsItems = (int [])URIStemQueryItems[i];
                writer.Write(qsItems.Length);
                for (int j = 0; j < qsItems.Length; ++j)
                    writer.Write(qsItems[j]);
            }
            writer.Write(Bandwidth);
        }
        public override void Load(BinaryReader reader)
        {
            // Reads the size prefix only to move past it.
            int size = reader.ReadInt32();
            ClientIPID = reader.ReadInt64();
            HostID = reader.ReadInt32();
            ServerDNSID = reader.ReadInt32();
            ClientDNSID = reader.ReadInt32();
            UserAgentID = reader.ReadInt32();
            SiteNameID = reader.ReadInt32();
            ComputerNameID = reader.ReadInt32();
            InitialReferrerIndex = reader.ReadInt32();
            SessionID = reader.ReadInt64();
            ServerIPVal = reader.ReadInt64();
            ServerPort = reader.ReadInt16();
            VisitorID = reader.ReadInt32();
            long timestamp = reader.ReadInt64();
            SessionBegin = DateTime.FromFileTime(timestamp);
            timestamp = reader.ReadInt64();
            SessionEnd = DateTime.FromFileTime(timestamp);
            FirstCookie = reader.ReadString();
            isActive = reader.ReadBoolean();
            int pathCount = reader.ReadInt32();
            // Counts from 1 to pathCount inclusive, so it reads exactly pathCount steps.
            for (int i = 1; i <= pathCount; ++i)
            {
                int val = reader.ReadInt32();
                URIStemPathQuickLookup[val] = true;
                URIStemPath.Add(val);
                // Empty placeholders keep the three lists parallel and make the readers fall back
                // to the lookups.
                URIStemPathStrings.Add("");
                int numQsPieces = reader.ReadInt32();
                int[] qsPieces = new int[numQsPieces];
                for (int j = 0; j < numQsPieces; ++j)
                    qsPieces[j] = reader.ReadInt32();
                URIStemQueryItems.Add(qsPieces);
            }
            Bandwidth = reader.ReadInt64();
        }
        /// <summary>
        /// Resets the record for reuse, setting SessionBegin to MinValue so the next AddToSession
        /// starts a new session. The processed and htFirstHits fields are left unchanged.
        /// </summary>
        public override void Clear()
        {
            SessionID = -1;
            ClientIPID = -1;
            HostID = -1;
            ServerDNSID = -1;
            ClientDNSID = -1;
            UserAgentID = -1;
            SiteNameID = -1;
            ComputerNameID = -1;
            InitialReferrerIndex = -1;
            ServerIPVal = 0;
            ServerPort = 0;
            VisitorID = -1;
            SessionBegin = DateTime.MinValue;
            SessionEnd = DateTime.MinValue;
            FirstCookie = string.Empty;
            URIStemPath.Clear();
            URIStemQueryItems.Clear();
            URIStemPathStrings.Clear();
            URIStemPathQuickLookup.Clear();
            Bandwidth = 0;
            isActive = true;
        }
            #endregion
    }
}
