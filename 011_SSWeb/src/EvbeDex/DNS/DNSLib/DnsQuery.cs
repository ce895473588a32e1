/*
 * Encodes a DNS question packet: the standard query header from DnsHeader for one question, then
 * the name as labels, then the 16-bit type and class.
 */
using System;
using System.Text;

namespace EvbeDex.DNS.DNSLib
{
	public class DnsQuery
	{
		#region data members
		public string name = "";
		public QueryType type = QueryType.A;
		public DnsClass _class = DnsClass.IN;
		#endregion

		public DnsQuery()
		{
		}

		#region primary operations
		/// <summary>
		/// Each dot-separated part becomes a length byte plus its ASCII bytes, and a zero byte ends
		/// the name, so mail.example.com is written as 4 mail 7 example 3 com 0. Type and class get
		/// a zero high byte, so only the low byte of each enum value is kept. The whole 512-byte
		/// buffer is returned, zero-filled after the class.
		/// </summary>
		public byte[] GetQueryBytes(int id)
		{
			string[] labels =  this.name.Split('.');
			byte[] headerBytes = DnsHeader.GetStandardQueryHeaderBytes(id, 1);
			byte[] queryBytes = new byte[512];
			byte[] temp;

			int counter = 0;

			headerBytes.CopyTo(queryBytes, counter);
			counter += headerBytes.Length;

			for (int i=0; i<labels.Length; i++)
			{
				queryBytes[counter++] = (byte) labels[i].Length;
				temp = Encoding.ASCII.GetBytes(labels[i]);
				temp.CopyTo(queryBytes,counter);
				counter += temp.Length;
			}
			queryBytes[counter++] = 0x00; 
			
			queryBytes[counter++] = 0x00; 
			queryBytes[counter++] =(byte) this.type;
			queryBytes[counter++] = 0x00; 
			queryBytes[counter++] =(byte) this._class;

			return queryBytes;
		}

		/// <summary>
		/// Same encoding as GetQueryBytes for a fixed MX question, usable without a DnsQuery
		/// instance.
		/// </summary>
		public static byte[] GetMXQueryBytes(int id, string domainName)
		{
			string[] labels =  domainName.Split('.');
			byte[] headerBytes = DnsHeader.GetStandardQueryHeaderBytes(id, 1);
			byte[] queryBytes = new byte[512];
			byte[] temp;

			int counter = 0;

			headerBytes.CopyTo(queryBytes, counter);
			counter += headerBytes.Length;

			for (int i=0; i<labels.Length; i++)
			{
				queryBytes[counter++] = (byte) labels[i].Length;
				temp = Encoding.ASCII.GetBytes(labels[i]);
				temp.CopyTo(queryBytes,counter);
				counter += temp.Length;
			}
			queryBytes[counter++] = 0x00; 
			
			queryBytes[counter++] = 0x00; 
			queryBytes[counter++] = 0x0F; // MX type
			queryBytes[counter++] = 0x00; 
			queryBytes[counter++] = 0x01; // IN

			return queryBytes;
		}
		#endregion
	}
}
