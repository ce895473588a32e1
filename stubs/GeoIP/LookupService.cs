// Stand-in for the legacy GeoIP LookupService and Location (namespace SStatSvc.Geo), written from
// the callers in 010. The data file the callers name holds one IP range a line, as comma-separated
// text:
//   first address,last address,country code,region code,city,organisation
// Empty fields are allowed; the organisation is the rest of the line and may hold commas. Blank
// lines and lines starting with # are skipped.
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Net;

namespace SStatSvc.Geo
{
    public class Location
    {
        public string countryCode;
        public string region;
        public string city;
        public string org;
    }

    public class LookupService
    {
        public const int GEOIP_STANDARD = 0;

        private class Range
        {
            public byte[] First;
            public byte[] Last;
            public Location Location;
        }

        private List<Range> _ranges;

        /// <summary>Reads the ranges of the data file; options are kept for the callers.</summary>
        public LookupService(string databaseFile, int options)
        {
            _ranges = new List<Range>();
            foreach (string line in File.ReadAllLines(databaseFile))
            {
                string text = line.Trim();
                if (text.Length == 0 || text.StartsWith("#"))
                    continue;
                string[] fields = text.Split(new[] { ',' }, 6);
                if (fields.Length < 3)
                    throw new FormatException("Bad line in " + databaseFile + ": " + line);
                _ranges.Add(new Range
                {
                    First = Key(IPAddress.Parse(fields[0].Trim())),
                    Last = Key(IPAddress.Parse(fields[1].Trim())),
                    Location = new Location
                    {
                        countryCode = fields[2].Trim(),
                        region = Field(fields, 3),
                        city = Field(fields, 4),
                        org = Field(fields, 5)
                    }
                });
            }
            _ranges.Sort((a, b) => Compare(a.First, b.First));
        }

        private static string Field(string[] fields, int index)
        {
            return index < fields.Length ? fields[index].Trim() : "";
        }

        /// <summary>The address as 16 bytes, IPv4 mapped into IPv6, so all addresses compare alike.</summary>
        private static byte[] Key(IPAddress address)
        {
            return address.AddressFamily == System.Net.Sockets.AddressFamily.InterNetwork ? address.MapToIPv6().GetAddressBytes() : address.GetAddressBytes();
        }

        private static int Compare(byte[] a, byte[] b)
        {
            for (int i = 0; i < a.Length; i++)
                if (a[i] != b[i])
                    return a[i].CompareTo(b[i]);
            return 0;
        }

        /// <summary>The location of the range holding the address, or null.</summary>
        public Location getLocation(IPAddress address)
        {
            if (_ranges == null)
                throw new ObjectDisposedException("LookupService");
            byte[] key = Key(address);
            int low = 0, high = _ranges.Count - 1, found = -1;
            while (low <= high)
            {
                int middle = (low + high) / 2;
                if (Compare(_ranges[middle].First, key) <= 0)
                {
                    found = middle;
                    low = middle + 1;
                }
                else
                    high = middle - 1;
            }
            if (found < 0 || Compare(key, _ranges[found].Last) > 0)
                return null;
            Location location = _ranges[found].Location;
            return new Location { countryCode = location.countryCode, region = location.region, city = location.city, org = location.org };
        }

        /// <summary>The organisation of the range holding the address, or null.</summary>
        public string getOrg(IPAddress address)
        {
            Location location = getLocation(address);
            return location == null ? null : location.org;
        }

        public void close()
        {
            _ranges = null;
        }

        /// <summary>The English name of a two-letter country code, or "N/A".</summary>
        public static string CountryNameFromCode(string code)
        {
            try
            {
                return new RegionInfo(code.Trim()).EnglishName;
            }
            catch (ArgumentException)
            {
                return "N/A";
            }
        }
    }
}
