using System;
using System.Net;

using EvbeDex.Common;

namespace SStatSvc.LogFiles.Smarter.Lookups
{
    public class Lookup_ClientIP : LookupBase
    {
        public Lookup_ClientIP()
        {

        }
                        
        /// <summary>
        /// Gets the full IP address information for the given host string.  The host string may be either
        /// a valid IP address or a host name, such as www.microsoft.com.
        /// </summary>
        /// <param name="host">Host string to lookup</param>
        /// <returns>IP Address</returns>
        public static System.Net.IPAddress GetIPAddress(String host)
        {
            try
            {
                // A string with no letters is tried as a literal IP address. Anything with
                // letters, or any parse failure, is resolved through DNS instead.
                if (host.IndexOfAny("abcdefghijklmnopqrstuvwxyzABCDEFGHIJKLMNOPQRSTUVWXYZ".ToCharArray()) == -1)
                    return System.Net.IPAddress.Parse(host);
            }
            catch
            { 
            }
            return DNSCache.Resolve(host);
        }      

        /// <summary>
        /// Gets the encoded value of the passed in IP address or host.
        /// </summary>
        /// <param name="ip">The IP address or host to encode.</param>
        /// <returns>The encoded IP address.</returns>
        public long GetIndex(string ip)
        {
            // This encoding must mirror GetValue, which rebuilds the address with the
            // IPAddress(long) constructor.
            return ConvertHelper.IPToLong(GetIPAddress(ip));
        }

        public string GetValue(long ipEncoded)
        {
            IPAddress oip = new IPAddress(ipEncoded);
            return oip.ToString();
        }

        public void ForceSave()
        {
        }
  
    }
}
