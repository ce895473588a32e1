/*
 * Builds and reads the 12-byte DNS message header. GetStandardQueryHeaderBytes writes the header
 * for an outgoing query. Parse turns the first 12 bytes of a reply into public fields, which
 * DnsAnswer uses for its response-code check and section counts. The masks pick the flag bits out
 * of bytes 2 and 3.
 */
namespace EvbeDex.DNS.DNSLib
{
	public class DnsHeader
	{

		#region bit masks
		private const byte qrMask = 0x80;
		private const byte opCodeMask = 0x78;
		private const byte aaMask = 0x4;
		private const byte tcMask = 0x2;
		private const byte rdMask = 0x1;
		/// <summary>
		/// The masks from raMask on apply to byte 3; the ones above apply to byte 2.
		/// </summary>
		private const byte raMask = 0x80;
		private const byte zMask = 0x70;
		private const byte rCodeMask = 0xF;
		#endregion
		
		#region header properties
		public int id;
		public bool query = true;
		public DnsOpCode opcode;
		public bool authoritativeAnswer;
		public bool truncation;
		public bool recursionDesired;
		public bool recursionAvailable;
		public DnsResponseCode responseCode;
		public int queryCount;
		public int answerCount;
		public int nameServerCount;
		public int addtlRecordsCount;
		#endregion

		/// <summary>
		/// The ID is written big-endian, so id 0x1234 becomes bytes 0x12, 0x34. Byte 2 is 0x01, so
		/// only the recursion-desired flag is on. The question count goes in bytes 4 and 5, and the
		/// other three counts stay zero.
		/// </summary>
		public static byte[] GetStandardQueryHeaderBytes(int id, int qCount)
		{
			byte[] bytes = new byte[12]; 
			
			bytes[0] = (byte) (id>>8);
			bytes[1] = (byte) id;
			bytes[2] = 0x01; 
			bytes[3] = 0x00;
			bytes[4] = (byte) (qCount>>8); 
			bytes[5] = (byte) qCount;

			for(int i=6;i<12;i++)
			{
				bytes[i] = 0x00;
			}
			return bytes;
		}

		public static DnsHeader Parse(byte[] bytes)
		{
			DnsHeader header = new DnsHeader();
			// Input shorter than 12 bytes yields null rather than a partial header.
			if(bytes.Length < 12) 
				return null;
			
			// Parse ID
			int hi = bytes[0];
			int lo = bytes[1];
			header.id = (hi << 8) + lo;
			
			// Parse QR
			header.query = ((bytes[2] & qrMask) == qrMask);

			// Parse opcode
			try
			{
				header.opcode = (DnsOpCode)(bytes[2] & opCodeMask);
			}
			catch
			{}

			// Parse authoritativeAnswer
			header.authoritativeAnswer = ((bytes[2] & aaMask) == aaMask);

			// Parse truncation
			header.truncation = ((bytes[2] & tcMask) == tcMask);

			// Parse recursionDesired
			header.recursionDesired = ((bytes[2] & rdMask) == rdMask);

			// Parse recusionAvailable
			header.recursionAvailable = ((bytes[3] & raMask) == raMask);

			// Parse responseCode
			try
			{
				header.responseCode = (DnsResponseCode)(bytes[3] & rCodeMask);
			}
			catch{}

			// Question Record Count
			hi = bytes[4];
			lo = bytes[5];
			// Each count is a big-endian 16-bit value, so bytes 0x00 0x02 give 2.
			header.queryCount = ((hi << 8) + lo);

			// Answer Record Count
			hi = bytes[6];
			lo = bytes[7];
			header.answerCount = ((hi << 8) + lo);

			// Name Server Record Count
			hi = bytes[8];
			lo = bytes[9];
			header.nameServerCount = ((hi << 8) + lo);

			// Additional Record Count
			hi = bytes[10];
			lo = bytes[11];
			header.addtlRecordsCount = ((hi << 8) + lo);
			
			return header;
		}
	}
}
