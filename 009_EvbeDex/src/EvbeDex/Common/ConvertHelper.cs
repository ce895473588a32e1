using System.Net;
using System.Net.Sockets;

namespace EvbeDex.Common
{
	public static class ConvertHelper
	{
		/// <summary>
		/// An IPv4 address as a number in network byte order, as IPAddress.Address gives it:
		/// 1.2.3.4 is 0x04030201. Other addresses give 0.
		/// </summary>
		public static long IPToLong(IPAddress ip)
		{
			if (ip == null)
				return 0;
			if (ip.IsIPv4MappedToIPv6)
				ip = ip.MapToIPv4();
			if (ip.AddressFamily != AddressFamily.InterNetwork)
				return 0;
			byte[] b = ip.GetAddressBytes();
			return (uint)b[0] | ((uint)b[1] << 8) | ((uint)b[2] << 16) | ((uint)b[3] << 24);
		}
	}
}
