/*
 * Builds geographic and network-owner reports from per-day client IP statistics, plus a direct
 * lookup of locations for a list of addresses. Each report opens a lookup service on a data file
 * stored beside the executing assembly. It walks every day from query.dateStart to query.dateEnd,
 * loading that day into one reused ClientIPStatsItem, and resolves each record's ClientIP to a
 * location or organisation. It adds the record's counts into a bucket keyed by that result, then
 * turns the buckets into a DataTable with one row each. That table goes through
 * CommonQueryFunctions for sorting, limiting and the footer, and query.AlreadySorted is then set.
 * The direct lookup skips aggregation and returns one row per address it was given.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Data;
using System.Reflection;
using System.IO;
using System.Net;

using EvbeDex.Common;
using EvbeDex.Common.Geographics;
using SStatSvc.Communication;
using SStatSvc.Geo;
using SStatSvc.Stats;

namespace SStatSvc.Queries
{
    /// <summary>
    /// Static report entry points; each fills the QueryDataReturn passed by ref instead of
    /// returning a value.
    /// </summary>
    public class Geographics
    {
        /// <summary>
        /// The private constructor stops instances from being created, since every member is
        /// static.
        /// </summary>
        private Geographics()
		{
		}
        /// <summary>
        /// Manual look up of Country Based on IP address
        /// </summary>
        public static void fGeographicCountryLookup(StatsQuery query, ref RalveLia.Config.Remoting.POCO.QueryDataReturn ret)
        {
            // Columns are untyped, so every cell holds a string.
            DataTable dt = new DataTable("results");
            dt.Columns.Add("IP");
            dt.Columns.Add("CountryCode");
            dt.Columns.Add("RegionCode");
            dt.Columns.Add("Country");
            dt.Columns.Add("Region");


            DataRow dr;
            SStatSvc.Geo.LookupService g;
            // The service is opened once per call and closed after the loop, so all lookups for
            // this request share it.
            g = new SStatSvc.Geo.LookupService(Path.Combine(Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location), "GeoIPCity.dat"),
                                                SStatSvc.Geo.LookupService.GEOIP_STANDARD);
            string[] ips = query.qi.paramValues[4].ToString().Split(',');
            string strRegion;
            Location l;
            foreach (string ip in ips)
            {
                // "--" stands for an unknown location and is kept when the lookup returns null,
                // throws or has a region shorter than two characters. Its first two characters
                // also serve as the country code below.
                strRegion = "--";

                try
                {
                    l = g.getLocation(IPAddress.Parse(ip));
                    // The length check keeps the Substring(0, 2) below from throwing, because a
                    // region shorter than two characters never replaces the two-character default.
                    if (l != null && l.region != null && l.region.Length >= 2)
                    {
                        strRegion = l.region;
                    }
                }
                catch { }
                // format dataset
                dr = dt.NewRow();

                dr[0] = ip;
                dr[1] = strRegion.Substring(0, 2);   // Country code
                dr[2] = strRegion;                   // Region code
                // Both display names are derived from the same region string, so an unresolved
                // address is passed as "--".
                dr[3] = EvbeDex.Common.Geographics.Geo.RegionCodeToCountryName(strRegion); // Country Name
                dr[4] = EvbeDex.Common.Geographics.Geo.RegionCodeToRegionName(strRegion);
                dt.Rows.Add(dr);
            }
            g.close();
            // Unlike the aggregate reports, this result is neither sorted, limited nor given
            // footer data.
            ret.TableData = dt;
        }

        /// <summary>
        /// Geographic stats broken down into the segments of Country by City
        /// </summary>
        /// <param name="query">Query Parameters</param>
        public static void fGeographicCountryByCity(StatsQuery query, ref RalveLia.Config.Remoting.POCO.QueryDataReturn ret)
        {
            // Buckets are keyed by "city|countryCode". An address that does not resolve lands in
            // "N/A|--".
            var items = new Dictionary<string, GeoByCityItem>();
            // One stats object is reused for every day; each Load call replaces what WrapperLookup
            // holds with that day's records.
            ClientIPStatsItem stats = new ClientIPStatsItem(query.details);
            string cityName;
            string countryCode;

            // parse dashboard settings
            string countryFilter = "";
            // The filter is optional. With fewer than five parameters, or an empty fifth one, the
            // lookup table stays empty and no country is excluded.
            if (query.qi.paramValues.Count >= 5)
            { countryFilter = query.qi.paramValues[4].ToString(); }
            if (countryFilter == null)
                countryFilter = "";
            // For example "us,ca" becomes the keys US and CA. Entries that fail HasValue are not
            // added, so a string made only of commas leaves the filter empty.
            string[] cca2 = countryFilter.Split(',');
            Dictionary<string, bool> countryFilterHashtable = new Dictionary<string, bool>();

            // initialize dashboard settings
            foreach (string code in cca2)
            {
                if (code.HasValue())
                {
                    countryFilterHashtable[code.ToUpper()] = true;
                }
            }

            LookupService g = new LookupService(Path.Combine(Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location), "GeoIPCity.dat"),
                                                SStatSvc.Geo.LookupService.GEOIP_STANDARD);

            // Both ends of the range are included. If dateStart is after dateEnd, no day is loaded
            // and the table has no rows.
            for (DateTime day = query.dateStart; day <= query.dateEnd; day = day.AddDays(1))
            {
                stats.Load(day);

                foreach (ClientIPStatsItemRecord nextRecord in stats.WrapperLookup.Values)
                {
                    var include = false;

                    cityName = "N/A";
                    countryCode = "--";
                    try
                    {
                        // Any exception, from building the address or from the lookup, is
                        // swallowed, and the record is counted under the defaults.
                        Location l = g.getLocation(new IPAddress(nextRecord.ClientIP));

                        if (l != null)
                        {
                            // A location may resolve while its city or country is blank; each
                            // blank part falls back to its own default.
                            cityName  = l.city.HasValue() ? l.city: "N/A";
                            countryCode = l.countryCode.HasValue() ? l.countryCode : "--";
                        }
                    }
                    catch { }

                    // For example a record resolved to Paris in FR goes into "Paris|FR".
                    var lookupKey = string.Format("{0}|{1}", cityName, countryCode);
                    GeoByCityItem item;
                    // include starts true only for a bucket created here. An existing bucket is
                    // already in the dictionary, so the additions below update the stored object
                    // directly.
                    if (!items.TryGetValue(lookupKey, out item))
                    {
                        item = new GeoByCityItem(cityName, countryCode, new TextStatsItemRecord());
                        include = true;
                    }

                    // Counts are added before the checks below. If a new bucket is then rejected,
                    // it is dropped with these counts, and the next record with the same key
                    // starts a fresh bucket.
                    item.textStatsItem.Hits += nextRecord.Hits;
                    item.textStatsItem.PageViews += nextRecord.PageViews;
                    item.textStatsItem.Sessions += nextRecord.Sessions;
                    item.textStatsItem.Bandwidth += nextRecord.Bandwidth;

                    // The lookup's country code is compared exactly against the upper-cased filter
                    // keys. When a filter is set, "--" is excluded unless it is listed. Because
                    // the key includes the country code, a stored bucket has already passed this
                    // check.
                    if (countryFilterHashtable.Count > 0 && !countryFilterHashtable.ContainsKey(countryCode))
                    {
                        include = false;
                    }
                    // A new bucket whose first record has no hits, views or sessions is not
                    // stored. Bandwidth alone does not keep it.
                    if (item.textStatsItem.Hits == 0 && item.textStatsItem.PageViews == 0 && item.textStatsItem.Sessions == 0)
                    {
                        include = false;
                    }

                    if (include)
                    {
                        items[lookupKey] = item;
                    }
                }
            }
            g.close();

            // Hits, Views and Visits are typed as long, and Bandwidth as double, so the sort step
            // can compare them as numbers.
            DataTable dt = new DataTable("results");
            dt.Columns.Add("CountryCode");
            dt.Columns.Add("Country");
            dt.Columns.Add("City");
            dt.Columns.Add("Hits", typeof(long));
            dt.Columns.Add("Views", typeof(long));
            dt.Columns.Add("Visits", typeof(long));
            dt.Columns.Add("Bandwidth", typeof(double));

            foreach (var item in items.Values)
            {
                DataRow dr = dt.NewRow();
                TextStatsItemRecord record = item.textStatsItem;

                // Every row reports at least one visit. The stored record itself is changed, not
                // only the row.
                if (record.Sessions == 0)
                { record.Sessions = 1; }

                dr[0] = item.countryCode;
                // The country name is looked up from the code here, once per bucket, not during
                // aggregation.
                dr[1] = SStatSvc.Geo.LookupService.CountryNameFromCode(item.countryCode);
                dr[2] = item.city;
                dr[3] = record.Hits;
                dr[4] = record.PageViews;
                dr[5] = record.Sessions;
                // Bandwidth is summed in the record's own unit and converted only for display.
                dr[6] = MathFunctions.BytesToKBytes(record.Bandwidth);

                dt.Rows.Add(dr);
            }

            // The same instance is passed to the sort and then asked for the footer, so
            // FinalizeAndRetrieveTable must run after SortAndLimitDataTable. AlreadySorted tells
            // callers the table needs no further sorting.
            CommonQueryFunctions commonQueryFunctions = new CommonQueryFunctions();
            ret.TableData = CommonQueryFunctions.SortAndLimitDataTable(dt, commonQueryFunctions, query);
            ret.FooterData = commonQueryFunctions.FinalizeAndRetrieveTable();
            query.AlreadySorted = true;
        }

		/// <summary>
		/// Geographic stats broken down into the segment of Country
		/// </summary>
		/// <param name="query">Query Parameters</param>
		public static void fGeographicCountry(StatsQuery query, ref RalveLia.Config.Remoting.POCO.QueryDataReturn ret)
		{
			// Same flow as the city report, but keyed by country code alone, using untyped
			// Hashtables.
			ClientIPStatsItem stats = new ClientIPStatsItem(query.details);
			DateTime day;
			Hashtable ht = new Hashtable();
			
			// parse dashboard settings
			string countryFilter = "";
			if (query.qi.paramValues.Count >= 5)
			{ countryFilter = query.qi.paramValues[4].ToString(); }
			if (countryFilter == null)
				countryFilter = "";
			string[] cca2 = countryFilter.Split(',');
			// Here empty entries are skipped by a plain length check. Codes are upper-cased, so
			// "gb" matches a lookup result of "GB".
			Hashtable countryFilterHashtable = new Hashtable(cca2.Length);
			// initialize dashboard settings
			foreach (string code in cca2)
			{
				if (code.Length > 0)
				{
					countryFilterHashtable[code.ToUpper()] = true;
				}
			}
			
			LookupService g = new LookupService(Path.Combine(Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location), "GeoIPCity.dat"),
                                                SStatSvc.Geo.LookupService.GEOIP_STANDARD);

			for(day = query.dateStart; day <= query.dateEnd; day = day.AddDays(1))
			{
                stats.Load(day);

				bool include;
                string countryCode;
				foreach(ClientIPStatsItemRecord rec in stats.WrapperLookup.Values)
				{
					include = false;

                    countryCode = "--";
                    try
                    {
                        Location l = g.getLocation(new IPAddress(rec.ClientIP));
                        
						// A null and an empty country code both end up in the "--" bucket. The
						// empty one is rewritten on the Location object itself.
						if (l != null && l.countryCode != null)
						{
                            if (l.countryCode.Length == 0)
							{ l.countryCode = "--"; }
							countryCode = l.countryCode;
						}
					}
					catch {}
					// The Hashtable indexer returns null for a missing key, which is how a new
					// bucket is detected.
					TextStatsItemRecord wrapper = (TextStatsItemRecord)ht[countryCode];
					if(wrapper == null)
					{
						wrapper = new TextStatsItemRecord();
						// Value carries the country code through to the output rows, because only
						// ht.Values is iterated there.
						wrapper.Value= countryCode;
						include = true;
					}
					wrapper.Hits += rec.Hits;
					wrapper.PageViews += rec.PageViews;
					wrapper.Sessions += rec.Sessions;
					wrapper.Bandwidth += rec.Bandwidth;

					// As in the city report, the filter only rejects a new bucket; once stored, a
					// bucket keeps collecting counts.
					if(countryFilterHashtable.Count > 0 && !countryFilterHashtable.ContainsKey(countryCode))
					{
						include = false;
					}
					if(wrapper.Hits == 0 && wrapper.PageViews == 0 && wrapper.Sessions == 0)
					{
						include = false;
					}

					if(include)
					{
						ht[countryCode] = wrapper;
					}
				}
			}
			g.close();


            DataTable dt = new DataTable("results");
            dt.Columns.Add("CountryCode");
            dt.Columns.Add("Country");
            dt.Columns.Add("Hits", typeof(long));
            dt.Columns.Add("Views", typeof(long));
            dt.Columns.Add("Visits", typeof(long));
            dt.Columns.Add("Bandwidth", typeof(double));

			foreach(TextStatsItemRecord record in ht.Values)
			{
                DataRow dr = dt.NewRow();

				if(record.Sessions == 0)
				{ record.Sessions = 1; }

                // Value is the country code, so the first two columns are the code and its name.
                dr[0] = record.Value;
                dr[1] = SStatSvc.Geo.LookupService.CountryNameFromCode(record.Value);
                dr[2] = record.Hits;
                dr[3] = record.PageViews;
                dr[4] = record.Sessions;
                dr[5] = MathFunctions.BytesToKBytes(record.Bandwidth);

                dt.Rows.Add(dr);
                
			}
            CommonQueryFunctions commonQueryFunctions = new CommonQueryFunctions();
            ret.TableData = CommonQueryFunctions.SortAndLimitDataTable(dt, commonQueryFunctions, query);
            ret.FooterData = commonQueryFunctions.FinalizeAndRetrieveTable();
            query.AlreadySorted = true;
		}

		/// <summary>
		/// Geographic stats broken down into the segments of Region (state) and Country
		/// </summary>
		/// <param name="query">Query Parameters</param>
		public static void fGeographicRegion(StatsQuery query, ref RalveLia.Config.Remoting.POCO.QueryDataReturn ret)
		{
			// Buckets are keyed by "countryCode|region", for example "US|CA". No country filter is
			// applied while aggregating; it is applied when rows are built.
			ClientIPStatsItem stats = new ClientIPStatsItem(query.details);
			DateTime day;
			Hashtable ht = new Hashtable();

            SStatSvc.Geo.LookupService g;
            g = new SStatSvc.Geo.LookupService(Path.Combine(Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location), "GeoIPCity.dat"),
                                                SStatSvc.Geo.LookupService.GEOIP_STANDARD);

			for(day = query.dateStart; day <= query.dateEnd; day = day.AddDays(1))
			{
                stats.Load(day);

				bool include;
                string region;
				foreach(ClientIPStatsItemRecord rec in stats.WrapperLookup.Values)
				{
					include = false;
					// An unresolved address, or one whose lookup throws, stays under "--|--".
					region = "--|--";

					try
					{
                            Location l = g.getLocation(new IPAddress(rec.ClientIP));
                            if (l != null)
							{
                                // A null country code throws here. The catch then leaves the key
                                // at "--|--".
                                if (l.countryCode.Length == 0)
									{ l.countryCode = "--"; }
								// A null region concatenates as empty, giving for example "US|".
								region = l.countryCode + '|' + l.region;
								// A pair that RegionCode does not recognise is folded into the
								// country-only key, so "XX|99" becomes "XX|" and all unknown
								// regions of one country share a bucket.
								if(RegionCode.Lookup(region) == "N/A")
								{
									region = l.countryCode + '|';
								}
							}
					}
					catch {}
					// New buckets are detected by a null from the Hashtable, and only buckets with
					// nonzero counts are stored.
					TextStatsItemRecord wrapper = (TextStatsItemRecord)ht[region];
					if(wrapper == null)
					{
						wrapper = new TextStatsItemRecord();
						wrapper.Value = region;
						include = true;
					}
					wrapper.Hits += rec.Hits;
					wrapper.PageViews += rec.PageViews;
					wrapper.Sessions += rec.Sessions;
					wrapper.Bandwidth += rec.Bandwidth;
					if(wrapper.Hits == 0 && wrapper.PageViews == 0 && wrapper.Sessions == 0)
					{
						include = false;
					}

					if(include)
					{
						ht[region] = wrapper;
					}
				}
			}
            

            DataTable dt = new DataTable("results");
            dt.Columns.Add("RegionCode");
            dt.Columns.Add("CountryCode");
            dt.Columns.Add("Region");
            dt.Columns.Add("Country");
            dt.Columns.Add("Hits", typeof(long));
            dt.Columns.Add("Views", typeof(long));
            dt.Columns.Add("Visits", typeof(long));
            dt.Columns.Add("Bandwidth", typeof(double));

            foreach (TextStatsItemRecord record in ht.Values)
            {
                // The country filter is applied here when rows are built, not during aggregation.
                // The fifth parameter is read as a comma-separated list of codes, each compared
                // case-insensitively against the first two characters of the key. An empty list
                // applies no filter.
                if (query.qi.paramValues.Count < 5 || CountryFilterMatches(query.qi.paramValues[4], record.Value.Substring(0, 2)))
                {
                    DataRow dr = dt.NewRow();

                    if (record.Sessions == 0)
                    { record.Sessions = 1; }

                    dr[0] = record.Value;
                    // The first two characters of the key are the country code; for "--|--" this
                    // gives "--".
                    dr[1] = record.Value.Substring(0, 2);
                    // Both names are looked up from the full key, not from the split parts.
                    dr[2] = SStatSvc.Geo.RegionCode.Lookup(record.Value);
                    dr[3] = SStatSvc.Geo.CountryCode.Lookup(record.Value);
                    dr[4] = record.Hits;
                    dr[5] = record.PageViews;
                    dr[6] = record.Sessions;
                    dr[7] = MathFunctions.BytesToKBytes(record.Bandwidth);

                    dt.Rows.Add(dr);
                }
            }

			// The service is closed only after the rows are built, although no lookup happens
			// after the day loop.
			g.close();

            CommonQueryFunctions commonQueryFunctions = new CommonQueryFunctions();
            ret.TableData = CommonQueryFunctions.SortAndLimitDataTable(dt, commonQueryFunctions, query);
            ret.FooterData = commonQueryFunctions.FinalizeAndRetrieveTable();
            query.AlreadySorted = true;
		}

		/// <summary>
		/// Geographic stats broken down into the segments of Region (state), Country, and City
		/// </summary>
		/// <param name="query">Query Parameters</param>
        public static void fGeographicRegionByCity(StatsQuery query, ref RalveLia.Config.Remoting.POCO.QueryDataReturn ret)
        {
            // Like the city report, but keyed by "city|region|countryCode", and the region code is
            // kept on each item for output.
            ClientIPStatsItem stats = new ClientIPStatsItem(query.details);
            DateTime day;
            var items = new Dictionary<string, GeoByCityItem>();
            SStatSvc.Geo.LookupService g;
            g = new SStatSvc.Geo.LookupService(Path.Combine(Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location), "GeoIPCity.dat"),
                                                SStatSvc.Geo.LookupService.GEOIP_STANDARD);

            for (day = query.dateStart; day <= query.dateEnd; day = day.AddDays(1))
            {
                stats.Load(day);

                foreach (ClientIPStatsItemRecord rec in stats.WrapperLookup.Values)
                {
                    bool include = false;
                    string countryCode = "--";
                    string regionName = "N/A";
                    string cityName = "N/A";

                    try
                    {
                        Location l = g.getLocation(new IPAddress(rec.ClientIP));
                        if (l != null)
                        {
                            // Each part falls back to its own default when blank, so one resolved
                            // location can still give a key such as "N/A|N/A|US".
                            countryCode = l.countryCode.HasValue() ? l.countryCode: "--";
                            regionName = l.region.HasValue() ? l.region : "N/A";
                            cityName = l.city.HasValue() ? l.city : "N/A";
                        }
                    }
                    catch { }

                    // For example a record that resolves to nothing goes into "N/A|N/A|--".
                    string lookupKey = string.Format("{0}|{1}|{2}", cityName, regionName, countryCode);

                    GeoByCityItem item;
                    if (!items.TryGetValue(lookupKey, out item))
                    {
                        // The four-argument constructor is used so regionCode is available when
                        // rows are built.
                        item = new GeoByCityItem(cityName, countryCode, regionName, new TextStatsItemRecord());
                        include = true;
                    }
                    // As in the other reports, counts go into a new bucket before the zero check,
                    // and a rejected bucket is dropped with them.
                    item.textStatsItem.Hits += rec.Hits;
                    item.textStatsItem.PageViews += rec.PageViews;
                    item.textStatsItem.Sessions += rec.Sessions;
                    item.textStatsItem.Bandwidth += rec.Bandwidth;
                    if (item.textStatsItem.Hits == 0 && item.textStatsItem.PageViews == 0 && item.textStatsItem.Sessions == 0)
                    {
                        include = false;
                    }

                    if (include)
                    {
                        items[lookupKey] = item;
                    }
                }
            }

            DataTable dt = new DataTable("results");
            dt.Columns.Add("RegionCode");
            dt.Columns.Add("CountryCode");
            dt.Columns.Add("Region");
            dt.Columns.Add("Country");
            dt.Columns.Add("City");
            dt.Columns.Add("Hits", typeof(long));
            dt.Columns.Add("Views", typeof(long));
            dt.Columns.Add("Visits", typeof(long));
            dt.Columns.Add("Bandwidth", typeof(double));

            foreach (var item in items.Values)
            {
                // As in the region report, the codes in the fifth parameter are compared
                // case-insensitively with the bucket's country code while rows are built.
                if (query.qi.paramValues.Count < 5 || CountryFilterMatches(query.qi.paramValues[4], item.countryCode))
                {
                    // The region key is rebuilt at output time with the same fallback as the
                    // region report. For example "US|N/A" is not recognised, so it becomes "US|"
                    // before its name is looked up.
                    var region = string.Format("{0}|{1}", item.countryCode, item.regionCode);
                    var regionName = SStatSvc.Geo.RegionCode.Lookup(region);

                    if (regionName == "N/A")
                    {
                        region = string.Format("{0}|", item.countryCode);
                        regionName = SStatSvc.Geo.RegionCode.Lookup(region);
                    }

                    DataRow dr = dt.NewRow();
                    TextStatsItemRecord record = item.textStatsItem;

                    if (record.Sessions == 0)
                    { record.Sessions = 1; }

                    // The RegionCode column holds the rebuilt key, which may end in "|" after the
                    // fallback.
                    dr[0] = region;
                    dr[1] = item.countryCode;
                    dr[2] = regionName;
                    // Here the country name is looked up from the bare code, while the region
                    // report passes the whole key.
                    dr[3] = SStatSvc.Geo.CountryCode.Lookup(item.countryCode);
                    dr[4] = item.city;
                    dr[5] = record.Hits;
                    dr[6] = record.PageViews;
                    dr[7] = record.Sessions;
                    dr[8] = MathFunctions.BytesToKBytes(record.Bandwidth);

                    dt.Rows.Add(dr);
                }
            }
            g.close();

            CommonQueryFunctions commonQueryFunctions = new CommonQueryFunctions();
            ret.TableData = CommonQueryFunctions.SortAndLimitDataTable(dt, commonQueryFunctions, query);
            ret.FooterData = commonQueryFunctions.FinalizeAndRetrieveTable();
            query.AlreadySorted = true;
		}

		/// <summary>
		/// Geographic stats broken down into world regions, countries and then states
		/// </summary>
		/// <param name="query">Query Parameters</param>
		public static void fGeographicWorldRegion(StatsQuery query, ref RalveLia.Config.Remoting.POCO.QueryDataReturn ret)
		{
			// Aggregates exactly as the region report does, with "countryCode|region" keys and the
			// same fallback, but it has no country filter.
			ClientIPStatsItem stats = new ClientIPStatsItem(query.details);
			DateTime day;
			Hashtable ht = new Hashtable();
            SStatSvc.Geo.LookupService g;
            g = new SStatSvc.Geo.LookupService(Path.Combine(Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location), "GeoIPCity.dat"),
                                                SStatSvc.Geo.LookupService.GEOIP_STANDARD);
			
			for(day = query.dateStart; day <= query.dateEnd; day = day.AddDays(1))
			{
                stats.Load(day);

				bool include;
                string region;
				foreach(ClientIPStatsItemRecord rec in stats.WrapperLookup.Values)
				{
					include = false;
					// "--|--" is the key for unresolved addresses and for lookups that throw.
					region = "--|--";

					try
					{
                        Location l = g.getLocation(new IPAddress(rec.ClientIP));
							if (l != null)
							{
                                if (l.countryCode.Length == 0)
									{ l.countryCode = "--"; }
								region = l.countryCode + '|' + l.region;
								// An unrecognised pair collapses to "countryCode|" so it still
								// counts toward its country.
								if(RegionCode.Lookup(region) == "N/A")
								{
									region = l.countryCode + '|';
								}
							}
					}
					catch {}
					TextStatsItemRecord record = (TextStatsItemRecord)ht[region];
					if(record == null)
					{
						record = new TextStatsItemRecord();
						record.Value = region;
						include = true;
					}
					record.Hits += rec.Hits;
					record.PageViews += rec.PageViews;
					record.Sessions += rec.Sessions;
					record.Bandwidth += rec.Bandwidth;
					// A new bucket is stored only if at least one of hits, views or sessions is
					// nonzero.
					if(record.Hits == 0 && record.PageViews == 0 && record.Sessions == 0)
					{
						include = false;
					}

					if(include)
					{
						ht[region] = record;
					}
				}
			}


            DataTable dt = new DataTable("results");
            dt.Columns.Add("RegionCode");
            dt.Columns.Add("CountryCode");
            dt.Columns.Add("Region");
            dt.Columns.Add("Country");
            dt.Columns.Add("Hits", typeof(long));
            dt.Columns.Add("Views", typeof(long));
            dt.Columns.Add("Visits", typeof(long));
            dt.Columns.Add("Bandwidth", typeof(double));

            foreach (TextStatsItemRecord record in ht.Values)
            {
                DataRow dr = dt.NewRow();

                if (record.Sessions == 0)
                { record.Sessions = 1; }

                dr[0] = record.Value;
                // The country code is taken as the first two characters of the stored key.
                dr[1] = record.Value.Substring(0, 2);
                dr[2] = SStatSvc.Geo.RegionCode.Lookup(record.Value);
                dr[3] = SStatSvc.Geo.CountryCode.Lookup(record.Value);
                dr[4] = record.Hits;
                dr[5] = record.PageViews;
                dr[6] = record.Sessions;
                dr[7] = MathFunctions.BytesToKBytes(record.Bandwidth);

                dt.Rows.Add(dr);
            }
            g.close();

            CommonQueryFunctions commonQueryFunctions = new CommonQueryFunctions();
            ret.TableData = CommonQueryFunctions.SortAndLimitDataTable(dt, commonQueryFunctions, query);
            ret.FooterData = commonQueryFunctions.FinalizeAndRetrieveTable();
            query.AlreadySorted = true;
		}

		/// <summary>
		/// Geographic stats broken down into ISPs
		/// </summary>
		/// <param name="query">Query Parameters</param>
		public static void fISP(StatsQuery query, ref RalveLia.Config.Remoting.POCO.QueryDataReturn ret)
		{
			// Buckets are keyed by the organisation string returned from the ISP data file, with
			// "N/A" for no answer.
			ClientIPStatsItem stats = new ClientIPStatsItem(query.details);
			DateTime day;
			Hashtable ht = new Hashtable();
            SStatSvc.Geo.LookupService g;
            g = new SStatSvc.Geo.LookupService(Path.Combine(Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location), "GeoIPISP.dat"),
                                                SStatSvc.Geo.LookupService.GEOIP_STANDARD);

			for(day = query.dateStart; day <= query.dateEnd; day = day.AddDays(1))
			{
                stats.Load(day);

				bool include;
                string isp;
				foreach(ClientIPStatsItemRecord rec in stats.WrapperLookup.Values)
				{
					include = false;
					isp = "N/A";

					try
					{
                        // getOrg is queried against the file opened above, so the same call gives
                        // ISP names here and organisation names in the next report.
                        string result = g.getOrg(new IPAddress(rec.ClientIP));
						// A null, empty or whitespace-only answer keeps "N/A", so all such
						// addresses share one bucket. Non-blank answers are used untrimmed as
						// keys.
						if (result != null && result.Trim() != "")
						{
							isp = result;
						}
					}
					catch {}
					// A missing key gives null from the Hashtable, which marks a bucket created in
					// this pass.
					TextStatsItemRecord wrapper = (TextStatsItemRecord)ht[isp];
					if(wrapper == null)
					{
						wrapper = new TextStatsItemRecord();
						wrapper.Value = isp;
						include = true;
					}
					wrapper.Hits += rec.Hits;
					wrapper.PageViews += rec.PageViews;
					wrapper.Sessions += rec.Sessions;
					wrapper.Bandwidth += rec.Bandwidth;
					if(wrapper.Hits == 0 && wrapper.PageViews == 0 && wrapper.Sessions == 0)
					{
						include = false;
					}

					if(include)
					{
						ht[isp] = wrapper;
					}
				}
			}
			g.close();


            DataTable dt = new DataTable("results");
            dt.Columns.Add("ISP");
            dt.Columns.Add("Hits", typeof(long));
            dt.Columns.Add("Views", typeof(long));
            dt.Columns.Add("Visits", typeof(long));
            dt.Columns.Add("Bandwidth", typeof(double));

            foreach (TextStatsItemRecord record in ht.Values)
            {
                DataRow dr = dt.NewRow();

                // Rows report at least one visit, changing the stored record.
                if (record.Sessions == 0)
                { record.Sessions = 1; }
                dr[0] = record.Value;
                dr[1] = record.Hits;
                dr[2] = record.PageViews;
                dr[3] = record.Sessions;
                dr[4] = MathFunctions.BytesToKBytes(record.Bandwidth);

                dt.Rows.Add(dr);
            }

            CommonQueryFunctions commonQueryFunctions = new CommonQueryFunctions();
            ret.TableData = CommonQueryFunctions.SortAndLimitDataTable(dt, commonQueryFunctions, query);
            ret.FooterData = commonQueryFunctions.FinalizeAndRetrieveTable();
            query.AlreadySorted = true;
		}

		/// <summary>
		/// Geographic stats broken down into organizations
		/// </summary>
		/// <param name="query">Query Parameters</param>
		public static void fOrganization(StatsQuery query, ref RalveLia.Config.Remoting.POCO.QueryDataReturn ret)
		{
			// Same logic as the ISP report, reading the organisation data file instead.
			ClientIPStatsItem stats = new ClientIPStatsItem(query.details);
			DateTime day;
			Hashtable ht = new Hashtable();

            SStatSvc.Geo.LookupService g;
            g = new SStatSvc.Geo.LookupService(Path.Combine(Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location), "GeoIPOrg.dat"),
                                                SStatSvc.Geo.LookupService.GEOIP_STANDARD);

			for(day = query.dateStart; day <= query.dateEnd; day = day.AddDays(1))
			{
                stats.Load(day);

				bool include;
                string isp;
                foreach (ClientIPStatsItemRecord rec in stats.WrapperLookup.Values)
				{
					include = false;
					isp = "N/A";

					try
					{
                        string result = g.getOrg(new IPAddress(rec.ClientIP));
						// Blank or whitespace answers fall back to "N/A"; any exception from the
						// lookup does the same through the catch.
						if (result != null && result.Trim() != "")
						{
							isp = result;
						}
					}
					catch {}
					TextStatsItemRecord wrapper = (TextStatsItemRecord)ht[isp];
					if(wrapper == null)
					{
						wrapper = new TextStatsItemRecord();
						wrapper.Value = isp;
						include = true;
					}
					wrapper.Hits += rec.Hits;
					wrapper.PageViews += rec.PageViews;
					wrapper.Sessions += rec.Sessions;
					wrapper.Bandwidth += rec.Bandwidth;
					// A bucket whose first record has zero hits, views and sessions is not kept.
					if(wrapper.Hits == 0 && wrapper.PageViews == 0 && wrapper.Sessions == 0)
					{
						include = false;
					}

					if(include)
					{
						ht[isp] = wrapper;
					}
				}
			}
			g.close();


            DataTable dt = new DataTable("results");
            dt.Columns.Add("Organization");
            dt.Columns.Add("Hits", typeof(long));
            dt.Columns.Add("Views", typeof(long));
            dt.Columns.Add("Visits", typeof(long));
            dt.Columns.Add("Bandwidth", typeof(double));

            foreach (TextStatsItemRecord record in ht.Values)
            {
                DataRow dr = dt.NewRow();

                // Visits is forced to at least one before the row is written.
                if (record.Sessions == 0)
                { record.Sessions = 1; }
                dr[0] = record.Value;
                dr[1] = record.Hits;
                dr[2] = record.PageViews;
                dr[3] = record.Sessions;
                dr[4] = MathFunctions.BytesToKBytes(record.Bandwidth);

                dt.Rows.Add(dr);
            }

            CommonQueryFunctions commonQueryFunctions = new CommonQueryFunctions();
            ret.TableData = CommonQueryFunctions.SortAndLimitDataTable(dt, commonQueryFunctions, query);
            ret.FooterData = commonQueryFunctions.FinalizeAndRetrieveTable();
            query.AlreadySorted = true;
		}

        /// <summary>
        /// Returns true when the comma-separated filter has no non-empty entries, or when one entry
        /// equals countryCode, ignoring case. For example ("us,ca", "CA") is true and ("us", "GB")
        /// is false. ("", "GB") and (",,", "GB") are true because nothing was listed. A null filter
        /// counts as empty.
        /// </summary>
        private static bool CountryFilterMatches(object filter, string countryCode)
        {
            string value = filter == null ? "" : filter.ToString();
            bool any = false;
            foreach (string code in value.Split(','))
            {
                if (code.Length == 0)
                    continue;
                any = true;
                if (code.ToUpperInvariant() == countryCode.ToUpperInvariant())
                    return true;
            }
            return !any;
        }

        /// <summary>
        /// Holds one city bucket: the labels it was keyed by and the record whose counts are added
        /// into in place.
        /// </summary>
        public class GeoByCityItem
        {
            public TextStatsItemRecord textStatsItem;
            public string city = "";
            public string countryCode = "";
            public string regionCode = "";
            /// <summary>
            /// This constructor leaves regionCode as "", so only items built with the four-argument
            /// constructor carry a region.
            /// </summary>
            public GeoByCityItem(string city, string countryCode, TextStatsItemRecord textStatsItem)
            {
                this.city = city;
                this.countryCode = countryCode;
                this.textStatsItem = textStatsItem;
            }
            public GeoByCityItem(string city, string countryCode, string regionCode, TextStatsItemRecord textStatsItem)
            {
                this.city = city;
                this.countryCode = countryCode;
                this.textStatsItem = textStatsItem;
                this.regionCode = regionCode;
            }
        }
	}
}
