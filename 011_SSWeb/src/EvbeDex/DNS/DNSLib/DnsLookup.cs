/*
 * Sends a DNS query over UDP and wraps the reply in a DnsAnswer. The query overloads build the
 * packet with DnsQuery, using the next id from the shared counter. They send it to the first
 * address in the static dnsServers list, which must hold at least one IPv4 address before any
 * query.
 */
using System.Net;
using System.Net.Sockets;

namespace EvbeDex.DNS.DNSLib
{
	public class DnsLookup
	{
		#region members
		public static string[] dnsServers = new string[0];
		public static bool useDnsCache = false;
		private static int id = 100;
		#endregion

		public static int Id
		{
			get
			{
				// Ids run from 100 up to 65535 and then start again at 100.
				if(id >= 65535)
					id = 100;
				return id++;
			}
		}

		public DnsLookup()
		{
		}

		#region primary operations
		public DnsAnswer QueryDnsServer(string name, QueryType type)
		{
			DnsQuery query = new DnsQuery();
			query.name = name;
			query.type = type;

			return this.QueryDnsServer(query);
		}

		public DnsAnswer QueryDnsServer(DnsQuery query)
		{
			int id = Id;
			byte[] queryData = query.GetQueryBytes(id);
			byte[] reply = QueryDnsServer(dnsServers[0], queryData);
			return new DnsAnswer(reply);
		}

		/// <summary>
		/// Waits two seconds for a reply and, on a timeout only, sends once more; a second timeout
		/// or any other socket error propagates. The 512-byte reply buffer is returned whole,
		/// however many bytes arrived.
		/// </summary>
		public byte[] QueryDnsServer(string dnsServerIp, byte[] queryData)
		{
			byte[] reply = new byte[512];
			try
			{
				EndPoint point = new IPEndPoint(IPAddress.Parse(dnsServerIp), 53);
				Socket s = new Socket(AddressFamily.InterNetwork, SocketType.Dgram, ProtocolType.Udp);
				s.SetSocketOption(SocketOptionLevel.Socket, SocketOptionName.ReceiveTimeout, 2000);

				try
				{
					s.SendTo(queryData, point);
					s.ReceiveFrom(reply, ref point);
				}
				catch (SocketException e)
				{
					if (e.SocketErrorCode == SocketError.TimedOut)
					{
						s.SendTo(queryData, point);
						s.ReceiveFrom(reply, ref point);
					}
					else
						throw;
				}
				finally
				{
					s.Close();
				}
			}
			catch { throw; }
			
			return reply;
		}

		#endregion
	}
}
