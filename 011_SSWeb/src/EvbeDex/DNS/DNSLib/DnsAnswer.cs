/*
 * Decodes a raw DNS response packet into header fields, resource-record entries and typed record
 * objects. Parsing happens lazily: the first read of any section property calls Parse. Parse reads
 * the 12-byte header through DnsHeader, then walks the question, answer, authority and additional
 * sections in order, each starting where the previous one ended. Resource records keep only the
 * offset and length of their data. The typed getters, such as GetMxRecords, go back to the first
 * packet and decode those bytes on demand with the same name and integer helpers. The small record
 * classes at the end hold the decoded values.
 */
using System;
using System.Collections;
using System.Text;

namespace EvbeDex.DNS.DNSLib
{
	public class DnsAnswer
	{
		/// <summary>
		/// Set by Parse; while it is null, reading any section property starts parsing.
		/// </summary>
		private DnsHeader header;
		private ResourceRecord[] queries;
		private ResourceRecord[] answers;
		private ResourceRecord[] nameServers;
		private ResourceRecord[] addtlRecords;
		/// <summary>
		/// Parse and the typed getters read only the first element.
		/// </summary>
		private byte[][] packets;

		#region properties
		public DnsHeader Header
		{
			get
			{
				// Each section property uses the header as its parsed flag, so the first read of
				// any of them fills all four arrays at once.
				if(this.header == null)
					this.Parse();
				return this.header;
			}
		}

		public ResourceRecord[] Queries
		{
			get
			{
				if(this.header == null)
					this.Parse();
				return this.queries;
			}
		}

		public ResourceRecord[] Answers
		{
			get
			{
				if(this.header == null)
					this.Parse();
				return this.answers;
			}
		}

		public ResourceRecord[] NameServers
		{
			get
			{
				if(this.header == null)
					this.Parse();
				return this.nameServers;
			}
		}

		public ResourceRecord[] AddtlRecords
		{
			get
			{
				if(this.header == null)
					this.Parse();
				return this.addtlRecords;
			}
		}
		#endregion

		public DnsAnswer(byte[][] packets)
		{
			this.packets = packets;
		}

		public DnsAnswer(byte[] packet)
		{
			this.packets = new byte[1][];
			this.packets[0] = packet;
		}

		#region primary operations
		/// <summary>
		/// Sections must be read in wire order because a record's start is only known once the
		/// previous record has been measured; the returned index chains through the four calls.
		/// </summary>
		public void Parse()
		{
			byte[] dnsPacket = this.packets[0];
			// The fixed DNS header takes bytes 0 to 11, so the first question starts at offset 12.
			int index = 12;
			
			this.header = DnsHeader.Parse(dnsPacket);
			// A non-zero response code stops parsing before any records are read, with the code's
			// ToString as the exception message.
			if(this.header.responseCode != 0)
				throw new Exception(this.header.responseCode.ToString());

			index = this.GetResourceRecords(dnsPacket, index,this.header.queryCount,true,out this.queries); 
			index = this.GetResourceRecords(dnsPacket, index,this.header.answerCount,false,out this.answers); 
			index = this.GetResourceRecords(dnsPacket, index,this.header.nameServerCount,false,out this.nameServers); 
			index = this.GetResourceRecords(dnsPacket, index,this.header.addtlRecordsCount,false,out this.addtlRecords); 
		}	

		/// <summary>
		/// Decodes the target name of each CNAME answer from its rdata offset. Compression pointers
		/// inside the name lead back into the same packet, which is why the whole packet is passed
		/// rather than just the record data.
		/// </summary>
		public CNameRecord[] GetCNameRecords()
		{
			ArrayList cnameRecords = new ArrayList();
			byte[] dnsPacket = this.packets[0];
			int index;
			string domainName; 

			foreach(ResourceRecord answer in this.Answers)
			{
				if(answer.type == ResourceRecordType.CName)
				{
					index = answer.rDataIndex;
					this.GetName(dnsPacket,index,0,out domainName);
					cnameRecords.Add(new CNameRecord(domainName));
				}
			}
			return (CNameRecord[])cnameRecords.ToArray(typeof(CNameRecord));
		}

		/// <summary>
		/// HINFO data is two length-prefixed character strings, CPU then OS; each is one length
		/// byte followed by that many ASCII bytes.
		/// </summary>
		public HInfoRecord[] GetHInfoRecords()
		{
			ArrayList hinfoRecords = new ArrayList();
			byte[] dnsPacket = this.packets[0];
			byte[] temp;
			int index;
			string cpu = "";
			string os = "";

			foreach(ResourceRecord answer in this.Answers)
			{
				if(answer.type == ResourceRecordType.HINFO)
				{
					index = answer.rDataIndex;

					temp = new byte[dnsPacket[index]];
					Array.Copy(dnsPacket,index+1,temp,0,dnsPacket[index]);
					cpu = Encoding.ASCII.GetString(temp);
					// Skips the length byte and the CPU text to land on the OS length byte; for a
					// 5-byte CPU string whose length byte is at offset 40, the OS length is read
					// at 46.
					index = index + dnsPacket[index] + 1;

					temp = new byte[dnsPacket[index]];
					Array.Copy(dnsPacket,index+1,temp,0,dnsPacket[index]);
					os = Encoding.ASCII.GetString(temp);
				
					hinfoRecords.Add(new HInfoRecord(cpu,os));
				}
			}
			return (HInfoRecord[])hinfoRecords.ToArray(typeof(HInfoRecord));
		}

		/// <summary>
		/// MX data is a 16-bit preference followed by the exchange host name, so the name starts
		/// two bytes after the rdata offset.
		/// </summary>
		public MxRecord[] GetMxRecords()
		{
			ArrayList mxRecords = new ArrayList();
			byte[] dnsPacket = this.packets[0];
			int index;
			int preference;
			string exchange;

			foreach(ResourceRecord answer in this.Answers)
			{
				if(answer.type == ResourceRecordType.MX)
				{
					index = answer.rDataIndex;
					preference= this.Get16bitInt(dnsPacket,index);
					this.GetName(dnsPacket,index+2,0,out exchange);
					mxRecords.Add(new MxRecord(exchange,preference));
				}
			}
			// Sorting uses MxRecord.CompareTo, so the lowest preference value, the most preferred
			// exchange, comes first.
			mxRecords.Sort();
			return (MxRecord[])mxRecords.ToArray(typeof(MxRecord));
		}

		/// <summary>
		/// NS data is a single, possibly compressed, domain name.
		/// </summary>
		public NsRecord[] GetNsRecords()
		{
			ArrayList nsRecords = new ArrayList();
			byte[] dnsPacket = this.packets[0];
			int index;
			string domainName; 

			foreach(ResourceRecord answer in this.Answers)
			{
				if(answer.type == ResourceRecordType.NS)
				{
					index = answer.rDataIndex;
					this.GetName(dnsPacket,index,0,out domainName);
					nsRecords.Add(new NsRecord(domainName));
				}
			}
			return (NsRecord[])nsRecords.ToArray(typeof(NsRecord));
		}

		/// <summary>
		/// PTR data is likewise a single domain name decoded from the rdata offset.
		/// </summary>
		public PtrRecord[] GetPtrRecords()
		{
			ArrayList ptrRecords = new ArrayList();
			byte[] dnsPacket = this.packets[0];
			int index;
			string domainName; 

			foreach(ResourceRecord answer in this.Answers)
			{
				if(answer.type == ResourceRecordType.PTR)
				{
					index = answer.rDataIndex;
					this.GetName(dnsPacket,index,0,out domainName);
					ptrRecords.Add(new PtrRecord(domainName));
				}
			}
			return (PtrRecord[])ptrRecords.ToArray(typeof(PtrRecord));
		}

		/// <summary>
		/// SOA data is two names followed by five 32-bit big-endian values. GetName returns the
		/// offset just past each name, so the integers are read from where the second name ended,
		/// whether or not that name used a compression pointer.
		/// </summary>
		public SoaRecord[] GetSoaRecords()
		{
			ArrayList soaRecords = new ArrayList();
			byte[] dnsPacket = this.packets[0];
			int index;
			string mName;
			string rName;
			uint serial;
			int refresh;
			int retry;
			int expire;
			uint minimum;

			foreach(ResourceRecord answer in this.Answers)
			{
				if(answer.type == ResourceRecordType.SOA)
				{
					index = answer.rDataIndex;
					index = this.GetName(dnsPacket,index,0,out mName);
					index = this.GetName(dnsPacket,index,0,out rName);
					serial = this.GetUInt(dnsPacket,index); index+=4;
					refresh = this.GetInt(dnsPacket,index); index+=4;
					retry = this.GetInt(dnsPacket,index); index+=4;
					expire = this.GetInt(dnsPacket,index); index+=4;
					minimum = this.GetUInt(dnsPacket,index); index+=4;
					soaRecords.Add(new SoaRecord(mName,rName,serial,refresh,retry,expire,minimum));
				}
			}
			return (SoaRecord[])soaRecords.ToArray(typeof(SoaRecord));
		}

		/// <summary>
		/// A TXT record can hold several strings; the loop reads length-prefixed strings until the
		/// end of the record's data. For example, rdata of 3 'a' 'b' 'c' 1 'd' yields two strings,
		/// "abc" and "d".
		/// </summary>
		public TxtRecord[] GetTxtRecords()
		{
			ArrayList txtRecords = new ArrayList();
			byte[] dnsPacket = this.packets[0];
			byte[] temp;
			int index;
			int length;
			ArrayList textStrings = new ArrayList();

			foreach(ResourceRecord answer in this.Answers)
			{
				if(answer.type == ResourceRecordType.TXT)
				{
					index = answer.rDataIndex;
					// The same list is reused for every TXT record; clearing it keeps one record's
					// strings out of the next, and ToArray gives each record its own array.
					textStrings.Clear();

					while(index < (answer.rDataIndex + answer.rDataLength))
					{
						length = dnsPacket[index++];
						temp = new byte[length];
						Array.Copy(dnsPacket,index,temp,0,length);
						textStrings.Add(Encoding.ASCII.GetString(temp));
						index += length;
					}
					txtRecords.Add(new TxtRecord((string[])textStrings.ToArray(typeof(string))));
				}
			}
			return (TxtRecord[])txtRecords.ToArray(typeof(TxtRecord));
		}

		public ARecord[] GetARecords()
		{
			ArrayList aRecords = new ArrayList();
			byte[] dnsPacket = this.packets[0];
			int index;
			int ipInt;

			foreach(ResourceRecord answer in this.Answers)
			{
				if(answer.type == ResourceRecordType.A)
				{
					index = answer.rDataIndex;
					ipInt = this.GetInt(dnsPacket,index);
					aRecords.Add(new ARecord(ipInt));
				}
			}
			return (ARecord[])aRecords.ToArray(typeof(ARecord));
		}

		/// <summary>
		/// The address is read as a 4-byte int from the rdata offset, and the bitmap is everything
		/// after the first six bytes, so its length is rDataLength minus 6.
		/// </summary>
		public WksRecord[] GetWksRecords()
		{
			ArrayList wksRecords = new ArrayList();
			byte[] dnsPacket = this.packets[0];
			byte[] bitmap;
			int index;
			int ipInt;
			int ipProtocol;

			foreach(ResourceRecord answer in this.Answers)
			{
				if(answer.type == ResourceRecordType.WKS)
				{
					index = answer.rDataIndex;
					ipInt = this.GetInt(dnsPacket,index);
					ipProtocol = this.Get16bitInt(dnsPacket,index);
					index += 6;

					bitmap = new byte[answer.rDataLength - 6];
					Array.Copy(dnsPacket,index,bitmap,0,answer.rDataLength - 6);
					
					wksRecords.Add(new WksRecord(ipInt,ipProtocol,bitmap));
				}
			}
			return (WksRecord[])wksRecords.ToArray(typeof(WksRecord));
		}

		#region helper functions
		/// <summary>
		/// Reads count consecutive records starting at index and returns the offset just after the
		/// last one, so the caller can begin the next section there; a count of zero gives an empty
		/// array and returns index unchanged.
		/// </summary>
		private int GetResourceRecords(byte[] data, int index, int count, bool query, out ResourceRecord[] resourceRecords)
		{
			ResourceRecord resourceRecord;
			ArrayList resourceRecordArr = new ArrayList();

			for(int i=0;i<count;i++)
			{
				index = this.GetResourceRecord(data,index,query, out resourceRecord);
				resourceRecordArr.Add(resourceRecord);
			}
			resourceRecords = (ResourceRecord[])resourceRecordArr.ToArray(typeof(ResourceRecord));
			return index;
		}

		/// <summary>
		/// Reads a record's name, type and class; question entries stop there. Other records go on
		/// to the 32-bit TTL and the 16-bit data length. The data itself is not decoded: its start
		/// and length are stored, and index jumps past it, so the next record begins at rdata start
		/// plus length.
		/// </summary>
		private int GetResourceRecord(byte[] data, int index, bool query, out ResourceRecord resourceRecord)
		{	
			resourceRecord = new ResourceRecord();
			string name="";
			
			index = this.GetName(data,index,0,out name);

			int type = data[index++] << 8;
			type += data[index++];
			int itemClass = data[index++] << 8;
			itemClass += data[index++];

			resourceRecord.name = name;
			resourceRecord.type = (ResourceRecordType)type;
			resourceRecord.classification = (DnsClass)itemClass;

			if(query)
				return index;
			
			int ttl = data[index++] << 24;
			ttl += data[index++] << 16;
			ttl += data[index++] << 8;
			ttl += data[index++];

			int rdlength = data[index++] << 8;
			rdlength += data[index++];
			
			int rRecordIndex = index;
			index = index+rdlength;
			
			resourceRecord.ttl = ttl;
			resourceRecord.rDataLength = rdlength;
			resourceRecord.rDataIndex = rRecordIndex;

			return index;		
		}

		private int GetName(byte[] data, int index, int depth, out string name)
		{
			name = "";
			string tempName;
			int len;
			int labelLen;
			int pointer;

			// The depth cap stops pointers that refer to each other from recursing forever; more
			// than ten nested pointers throw.
			if(depth > 10)
				throw new Exception("Resursive depth for extracting an rr name has been exceeded.");
			
			// each label take up 63 bytes plus 1 byte for length.
			len = data[index++] ;
			while (len != 0)
			{
				// data in this byte is pointer into another label
				if((len & 0xC0) == 0xC0) 
				{
					// Example: bytes 0xC0 0x0C give pointer (0x00 << 8) + 0x0C = 12, the offset of
					// the first question name right after the header.
					pointer = (len & 0x3F) << 8;
					pointer += data[index++];
					GetName(data,pointer,depth+1,out tempName);
					name = name + tempName;
					return index;
				}
				tempName = Encoding.ASCII.GetString(data,index,len);
				index=index+len;
				len = data[index++];
				
				// A dot is added only when another label follows, so the name never ends in a dot;
				// a label followed by a pointer still gets its dot because the pointer byte is
				// non-zero.
				name = name + ((len>0) ? tempName + "." : tempName);
			}

			return index;
		}

		/// <summary>
		/// Big-endian 32-bit read without sign, used for the SOA serial and minimum so values above
		/// 2^31 stay positive.
		/// </summary>
		private uint GetUInt(byte[] data, int index)
		{
			uint i = (uint)data[index++] << 24;
			i += (uint)data[index++] << 16;
			i += (uint)data[index++] << 8;
			i += data[index++];

			return i;
		}

		/// <summary>
		/// Same big-endian read into a signed int; bytes FF FF FF FF give -1.
		/// </summary>
		private int GetInt(byte[] data, int index)
		{
			int i = data[index++] << 24;
			i += data[index++] << 16;
			i += data[index++] << 8;
			i += data[index++];

			return i;
		}

		/// <summary>
		/// Big-endian 16-bit read, ranging from 0 to 65535.
		/// </summary>
		private int Get16bitInt(byte[] data, int index)
		{
			int i = data[index++]<<8;
			i += data[index++];

			return i;
		}

		#endregion
		#endregion	
	}
	
	#region home made structs
	public class MxRecord : IComparable
	{
		public int preference;
		private string ip = "";

		#region public members
		/// <summary>
		/// Resolves the exchange host name on first read and caches the first returned address. A
		/// failed lookup is swallowed and leaves the value empty, so the next read tries again.
		/// </summary>
		public string IP
		{
			get
			{
				if(this.ip.Length == 0)
				{
					try
					{
						System.Net.IPHostEntry hostEntry = System.Net.Dns.GetHostEntry(this.exchange);
						if (hostEntry.AddressList.Length > 0)
							this.ip = hostEntry.AddressList[0].ToString();
					}
					catch
					{
					}
				}
				return this.ip;
			}
			set
			{
				this.ip = value;
			}
		}
		public string exchange = "";
		#endregion

		public MxRecord(string exchange, int preference)
		{
			this.exchange = exchange;
			this.preference = preference;
		}
	
		/// <summary>
		/// Returns a negative number when this record has the lower preference, so sorting puts 10
		/// before 20; the difference of two 16-bit values cannot overflow. The cast throws unless
		/// obj is an MxRecord.
		/// </summary>
		public int CompareTo(object obj)
		{
			MxRecord mx = (MxRecord)obj;
			return this.preference - mx.preference;
		}
	}

	public class CNameRecord
	{
		public string domainName = "";

		public CNameRecord(string domainName)
		{
			this.domainName = domainName;
		}
	}

	public class HInfoRecord
	{
		public string cpu = "";
		public string os = "";

		public HInfoRecord(string cpu, string os)
		{
			this.cpu = cpu;
			this.os = os;
		}
	}

	public class NsRecord
	{
		public string domainName = "";

		public NsRecord(string  domainName)
		{
			this.domainName = domainName;
		}
	}

	public class PtrRecord
	{
		public string domainName = "";

		public PtrRecord(string domainName)
		{
			this.domainName = domainName;
		}
	}

	public class SoaRecord
	{
		public uint serial;
		public int refresh;
		public int retry;
		public int expire;
		public uint minimum;
		public string mName = "";
		public string rName = "";

		public SoaRecord(string  mName,
		string rName,
		uint serial,
		int refresh,
		int retry,
		int expire,
		uint minimum)
		{	
			this.mName = mName;
			this.rName = rName;
			this.serial = serial;
			this.refresh = refresh;
			this.retry = retry;
			this.expire = expire;
			this.minimum = minimum;
		}
	}

	public class TxtRecord
	{
		/// <summary>
		/// One entry per character string found in the record's data, in wire order.
		/// </summary>
		public string[] textArr;

		public TxtRecord(string[] textArr)
		{
			this.textArr = textArr;
		}
	}
	
	public class ARecord
	{
		public int ipInt;
		private string ip = "";

		/// <summary>
		/// Builds the dotted string top byte first and caches it; an ipInt read from bytes C0 00 02
		/// 01 gives 192.0.2.1.
		/// </summary>
		public string Ip
		{
			get
			{
				if(this.ip.Length == 0)
				{
					this.ip = String.Format("{0}.{1}.{2}.{3}", 
						(byte)(this.ipInt >> 24), 
						(byte)(this.ipInt >> 16), 
						(byte)(this.ipInt >> 8), 
						(byte)this.ipInt);
				}
				return this.ip;
			}
		}

		public ARecord(int ipInt)
		{
			this.ipInt = ipInt;
		}
	}

	public class WksRecord
	{
		public int ipInt;
		public int ipProtocol;
		public byte[] bitmap = new byte[0];
		private string ip = "";

		/// <summary>
		/// Formats and caches the address the same way as ARecord.Ip.
		/// </summary>
		public string Ip
		{
			get
			{
				if(this.ip.Length == 0)
				{
					this.ip = String.Format("{0}.{1}.{2}.{3}", 
						(byte)(this.ipInt >> 24), 
						(byte)(this.ipInt >> 16), 
						(byte)(this.ipInt >> 8), 
						(byte)this.ipInt);
				}
				return this.ip;
			}
		}

		public WksRecord(int ipInt, int ipProtocol, byte[] bitmap)
		{
			this.ipInt = ipInt;
			this.ipProtocol = ipProtocol;
			this.bitmap = bitmap;
		}
	}
	#endregion	
}
