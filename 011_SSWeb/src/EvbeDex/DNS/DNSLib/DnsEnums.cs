namespace EvbeDex.DNS.DNSLib
{
	/// <summary>
	/// The DNS message codes of RFC 1035 that the DNS classes read and write
	/// </summary>
	public enum DnsOpCode
	{
		Query = 0,
		IQuery = 0x08,
		Status = 0x10
	}

	public enum DnsResponseCode
	{
		NoError = 0,
		FormatError = 1,
		ServerFailure = 2,
		NameError = 3,
		NotImplemented = 4,
		Refused = 5
	}

	public enum DnsClass
	{
		IN = 1,
		CS = 2,
		CH = 3,
		HS = 4
	}

	public enum ResourceRecordType
	{
		A = 1,
		NS = 2,
		CName = 5,
		SOA = 6,
		WKS = 11,
		PTR = 12,
		HINFO = 13,
		MX = 15,
		TXT = 16
	}

	public enum QueryType
	{
		A = 1,
		NS = 2,
		CName = 5,
		SOA = 6,
		WKS = 11,
		PTR = 12,
		HINFO = 13,
		MX = 15,
		TXT = 16,
		ANY = 255
	}
}
