/*
 * Declares an empty public class that has no members.
 */
namespace SSWeb.HelperClasses.DnsLib
{
	public class TXTRecordLookup
	{
	}
}
