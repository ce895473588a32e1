/*
 * Holds one parsed record's name, type, class and TTL, plus the offset and length of its data
 * inside the packet, which DnsAnswer's typed getters decode later.
 */
namespace EvbeDex.DNS.DNSLib
{
	public class ResourceRecord
	{
		#region instance members
		public string name = "";
		public ResourceRecordType type = ResourceRecordType.A;
		public DnsClass classification = DnsClass.IN;
		public int ttl;
		public int rDataIndex;
		public int rDataLength;
		#endregion

		public ResourceRecord()
		{
		}

		public ResourceRecord(string name, int ttl, ResourceRecordType type, DnsClass classification)
		{
			this.name = name;
			this.ttl = ttl;
			this.type = type;
			this.classification = classification;
		}
	}
}
