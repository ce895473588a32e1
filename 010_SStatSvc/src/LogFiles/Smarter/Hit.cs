/*
 * Represents one parsed log line as a compact record of numeric lookup IDs plus raw request
 * values. The constructor copies values from a LogFileEntry, turns each text field into an ID
 * through the matching table of a LookupSupport, and flags spiders from the user agent. Save
 * writes a variable-length binary record: CalculateDataFlags sets one flag for each field worth
 * storing, Save sums a length from those flags, and WriteMethod2 emits a 2-byte length, a 4-byte
 * flag word, SessionID, SessionHitIndex and the time, followed by only the flagged fields in a
 * fixed order that Load reads back in the same order. The static helpers classify URI stems.
 */
using System;
using System.IO;
using System.Text;
using System.Globalization;
using System.Data;

using SStatSvc.LogFiles;
using SStatSvc.Config;
using SStatSvc.LogFiles.Smarter.Lookups;
using SStatSvc.Data;
using SStatSvc.Utility;

namespace SStatSvc.LogFiles.Smarter
{
	public class Hit :ItemRecordBase
	{
		/// <summary>
		/// -1 means no lookup ID; where CalculateDataFlags checks an ID, a value still at -1 is
		/// treated as absent and not saved.
		/// </summary>
		public int		UsernameID = -1; //4 Bytes
		public int		HostID = -1; //4 Bytes
		public int		URIStemID = -1; //4 Bytes
		public int		ServerDNSID = -1; //4 Bytes
		public int		ClientDNSID = -1; //4 Bytes
		public int		SiteNameID = -1; //4 Bytes
		public int		ComputerNameID = -1; //4 Bytes
		public int		ReferrerID = -1; //4 Bytes
		public int		SessionHitIndex = -1; //4 Bytes?
		public DateTime LogTime = DateTime.MinValue; //8 Bytes

		public string	_URIQuery = string.Empty;
		public int		ProtocolStatus = 0; //2 Bytes
		public long		Win32Status = 0; //8 Bytes
		public int		BytesSent = 0; //4 Bytes
		public int		BytesReceived = 0; //4 Bytes
		public int		TimeTakenMS = 0; //4 Bytes
		public CacheHitType CacheHit = CacheHitType.CacheMiss; //1 Byte
		public ProtocolMethod Method = ProtocolMethod.MethodOther; //1 Byte
		public string	ServerIP = string.Empty;
		public int		ServerPort = 0; //4 Bytes
		public string	Cookie = string.Empty;
		public ProtocolVersion ProtocolVersion = ProtocolVersion.OtherVersion; //1 Byte
		/// <summary>
		/// Not set by this class; URIStatsItem counts a session for a URI only when this is true.
		/// </summary>
		public bool FirstHitOnThisURLForSession = false;

		//NOT STORED
		private int _spiderId = -1;
		public long SessionID {get;set;}
		public int SpiderID { get { return _spiderId; } set { _spiderId = -1; } }
		/// <summary>
		/// True only after SetSpiderInfo has found a spider and stored its index.
		/// </summary>
		public bool IsSpider { get { return _spiderId != -1; } }
		private string _spiderName = "";
		public string SpiderName { get { return _spiderName; } }
		/// <summary>
		/// Starts true so the first read of SessionIDString builds the string.
		/// </summary>
		private bool _sessionIDStringChanged = true;
		private string _sessionIDString = string.Empty;
		private long _clientIPID = -1;
		public long ClientIPID
		{ get { return _clientIPID; }
		set
		{
			_clientIPID = value;
			_sessionIDStringChanged = true;
		} }
		private int _userAgentID = -1;
		public int UserAgentID
		{
			get { return _userAgentID; }
			set
			{
				_userAgentID = value;
				_sessionIDStringChanged = true;
			}
		}
		/// <summary>
		/// Cached key made of the client IP ID, user agent ID and host ID, for example "12|7|3"; it
		/// is rebuilt only after ClientIPID or UserAgentID is assigned, since only those setters
		/// mark it stale.
		/// </summary>
		public string SessionIDString { get
		{
			if (_sessionIDStringChanged)
			{
				_sessionIDStringChanged = false;
				_sessionIDString = string.Format(CultureInfo.InvariantCulture, "{0}|{1}|{2}", ClientIPID, UserAgentID,HostID);
			}
			return _sessionIDString;
		} }

		//=======================
		public Hit()
			: base()
		{
		}
		//=======================
		public Hit(LogFileEntry entry, LookupSupport lookupSupporter)
			: base()
		{
			// --- LOAD STATS ---
			LogTime = entry.LogTime;
			_URIQuery = entry.URIQuery;
			ProtocolStatus = entry.ProtocolStatus;
			Win32Status = entry.Win32Status;
			BytesSent = entry.BytesSent;
			BytesReceived = entry.BytesReceived;
			TimeTakenMS = entry.TimeTakenMS;
			CacheHit = entry.CacheHit;
			Method = entry.Method;
			ServerIP = entry.ServerIP;
			ServerPort = entry.ServerPort;
			Cookie = entry.Cookie;
			ProtocolVersion = entry.ProtocolVersion;
			// ---------------------
			lookupSupporter.Day = entry.LogTime;
			// --- LOAD INDICIES ---
			ClientIPID = lookupSupporter.ClientIPs.GetIndex(entry.ClientIP);
			UsernameID = lookupSupporter.Usernames.GetIndex(entry.UserName);
			HostID = lookupSupporter.Hosts.GetIndex(entry.Host);
			URIStemID = lookupSupporter.URIStems.GetIndex(entry.URIStem);
			ServerDNSID = lookupSupporter.ServerDNS.GetIndex(entry.ServerDNS);
			ClientDNSID = lookupSupporter.ClientDNS.GetIndex(entry.ClientDNS);
			UserAgentID = lookupSupporter.UserAgents.GetIndex(entry.UserAgent);
			SiteNameID = lookupSupporter.SiteNames.GetIndex(entry.SiteName);
			ComputerNameID = lookupSupporter.ComputerNames.GetIndex(entry.ComputerName);
			ReferrerID = lookupSupporter.Referrers.GetIndex(entry.Referrer);

			// --- SPIDER INFO ---
			SetSpiderInfo(entry.UserAgent, lookupSupporter);

		}


		// --------------------------------------------------------
		//	void SetSpiderInfo(string, LookupSupport)
		// --------------------------------------------------------
		/// <summary>
		/// Determine if the given useragent is a spider and store the spider id / name
		/// </summary>
		/// <param name="userAgent">Useragent to check</param>
		/// <param name="lookupSupport">Lookup support to use for the spider id lookup</param>
		public void SetSpiderInfo(string userAgent, LookupSupport lookupSupport)
		{
			try
			{
				// _spiderName receives the out value even when no spider is found; any exception
				// is swallowed and leaves _spiderId as it was, -1 for a new Hit.
				bool isSpider = SStatSvc.Config.MasterUserAgentList.instance.IsSpider(userAgent, out _spiderName);
				if (isSpider)
					_spiderId = lookupSupport.SpiderBots.GetIndex(_spiderName);

			}
			catch { }

		}

		// --------------------------------------------------------
		//	string TrimDefaultDocuments(string, SiteSettings)
		// --------------------------------------------------------

		/// <summary>
		/// Removes the default document name from a URI stem
		/// </summary>
		/// <param name="URIStem">The URIStem to clean</param>
		/// <param name="details">Need the site details to know the name of the default docs for this site</param>
		/// <returns>The fully clean URIstem</returns>
		public static string TrimDefaultDocuments(string URIStem, SiteSettings details)
		{
			// The result is lowercased even when no default document matches. The first matching
			// name wins: with "index.htm", "/Dir/Index.htm" becomes "/dir/" and "/index.htm"
			// becomes "/", while "/dir/myindex.htm" is left alone because the match needs a '/'
			// before the name.
			string stemLC = URIStem.ToLower(CultureInfo.InvariantCulture);

			foreach (string s in details.DefaultDocumentArray)
			{
				if (stemLC.EndsWith("/" + s))
				{
					if (stemLC.Length == (s.Length) + 1)
					{
						stemLC = "/";
						break;
					}
					else
					{
						stemLC = stemLC.Substring(0,  stemLC.Length - s.Length);
						break;
					}
				}
			}
			return stemLC;
		}
		//=======================
		public static bool IsPageView(string URIStem, SiteSettings details)
		{
			bool found = false;
			try
			{
				string URIExtension;
				// Determine extension of stem
				int extensionIndex = URIStem.LastIndexOf('.');
				if (extensionIndex != -1) 
				{	// Stem has an extesion, check that it doesnt hide in a path
					int i = URIStem.IndexOf('/', extensionIndex);
					if (i > extensionIndex)
					{	// There's a / after the effective extension == is part of path
						found = true;
					}
					// Check if extension is one we count as a page
					URIExtension = URIStem.Substring(extensionIndex).ToLower(CultureInfo.InvariantCulture) + "|";
					if(details.ExtensionPagesString.IndexOf(URIExtension) != -1)
					{
						found = true;
					}
				}
				// No extension at all - it must be a page or a directory - can't tell so flag true
				else if (URIStem.EndsWith("/"))
				{
					found = true;
				}
				else
				{
					found = true;
				}
			}
			catch(Exception)
			{
				//Let it go - default to false
			}
			return found;
		}
		//--===============================
		public static bool IsDirectoryHit(string URIStem)
		{
			bool found = false;
			try
			{
				// Determine extension of stem
				int extensionIndex = URIStem.LastIndexOf('.');
				if (extensionIndex != -1)
				{	// Stem has an extesion, check that it doesnt hide in a path
					int i = URIStem.IndexOf('/', extensionIndex);
					if (i > extensionIndex)
					{
						found = true;
					}
				}
				// No extension at all - it must be a directory since not a page
				else if (URIStem.EndsWith("/"))
				{
					found = true;
				}
				else
				{
					found = true;
				}
			}
			catch(Exception)
			{
				//Let it go - default to false
			}
			return found;
		}
		//=======================

		protected long CalculateDataFlags()
		{
			// Each flag is added with += at most once, so the sum equals a bitwise OR provided the
			// flag values are distinct bits. A ProtocolStatus or TimeTakenMS of 0 is not -1 and is
			// still stored; only BytesSent and BytesReceived treat 0 as absent. For those two,
			// values up to 32767, negatives included, take 2 bytes, and 40000 takes 4.
			long DF = 0;
			//URIStem						
			if ((URIStemID != -1))
				DF += (long)DataFlags.UriStemExists;
			//ProtocolStatus
			if (ProtocolStatus != -1)
			{
				DF += (long)DataFlags.ProtocolStatusExists;
			}
			//Win32Status
			if (Win32Status != -1)
			{
				// Chooses the smaller form when the value fits in a short: 404 uses 2 bytes, while
				// 70000 uses 8.
				if ((Win32Status <= short.MaxValue) && (Win32Status >= Int16.MinValue))
					DF += (long)DataFlags.Win32StatusExists_16B;
				else
					DF += (long)DataFlags.Win32StatusExists_64B;
			}
			//TimeTakenMS					
			if (TimeTakenMS != -1)
				DF += (long)DataFlags.TimeTakenMSExists;
			//ReferrerID
			if (ReferrerID != -1)
				DF += (long)DataFlags.DateReferrerIDExists;
			//Username
			if (UsernameID != -1)
				DF += (long)DataFlags.UserNameExists;
			//ProtocolVersion
			if (ProtocolVersion != ProtocolVersion.OtherVersion)
				DF += (long)DataFlags.ProtocolVersionExists;
			//Method
			if (Method != ProtocolMethod.MethodOther)
				DF += (long)DataFlags.MethodExists;
			//CacheHit
			if (CacheHit != CacheHitType.CacheMiss)
				DF += (long)DataFlags.CacheHitExists;
			//BytesSent
			if (BytesSent != 0)
				if (BytesSent <= short.MaxValue)
					DF += (long)DataFlags.BytesSentExists_16B;
				else
					DF += (long)DataFlags.BytesSentExists_32B;
			//BytesReceived
			if (BytesReceived != 0)
				if (BytesReceived <= short.MaxValue)
					DF += (long)DataFlags.BytesReceivedExists_16B;
				else
					DF += (long)DataFlags.BytesReceivedExists_32B;

			return DF;
		}
		//=======================
		public override void Save(BinaryWriter writer)
		{
			long dataFlags = CalculateDataFlags();
			// 24 counts the flags (4), SessionID (8), SessionHitIndex (4) and the file time (8);
			// the 2-byte length field itself is not included, matching Load, which reads the
			// length and then exactly that many bytes. A hit with only UriStem, a 16-bit status
			// and a 16-bit Win32Status gives 24 + 4 + 2 + 2 = 32.
			short DataLength = 24; //Length of flags + ticks + id

			if (0 != (dataFlags & (long)DataFlags.UriStemExists)) DataLength += 4;
			if (0 != (dataFlags & (long)DataFlags.ProtocolStatusExists)) DataLength += 2;
			if (0 != (dataFlags & (long)DataFlags.Win32StatusExists_16B)) DataLength += 2;
			if (0 != (dataFlags & (long)DataFlags.Win32StatusExists_64B)) DataLength += 8;
			if (0 != (dataFlags & (long)DataFlags.BytesSentExists_16B)) DataLength += 2;
			if (0 != (dataFlags & (long)DataFlags.BytesSentExists_32B)) DataLength += 4;
			if (0 != (dataFlags & (long)DataFlags.BytesReceivedExists_16B)) DataLength += 2;
			if (0 != (dataFlags & (long)DataFlags.BytesReceivedExists_32B)) DataLength += 4;
			if (0 != (dataFlags & (long)DataFlags.TimeTakenMSExists)) DataLength += 4;
			if (0 != (dataFlags & (long)DataFlags.DateReferrerIDExists)) DataLength += 4;
			if (0 != (dataFlags & (long)DataFlags.CacheHitExists)) DataLength += 1;
			if (0 != (dataFlags & (long)DataFlags.MethodExists)) DataLength += 1;
			if (0 != (dataFlags & (long)DataFlags.UserNameExists)) DataLength += 4;
			if (0 != (dataFlags & (long)DataFlags.ProtocolVersionExists)) DataLength += 1;

			WriteMethod2(writer, dataFlags, DataLength);
		}
		//=======================
		private void WriteMethod2(BinaryWriter writer, long dataFlags, short DataLength)
		{
			// 67 bytes covers the largest possible record: 2 + 24 + at most 37 optional bytes =
			// 63.
			byte[] buffer = new byte[67];

			// BitConverter uses the machine's byte order, and Load decodes the same layout with
			// Buffer.BlockCopy. ToFileTime converts local time to UTC file time and throws for
			// times before 1601, including the MinValue default, so LogTime must be set before
			// saving.
			int offset = 0;

			//DataLength
			Array.Copy(BitConverter.GetBytes(DataLength), 0, buffer, offset, 2); offset += 2;
			//DataFlags
			Array.Copy(BitConverter.GetBytes((int)dataFlags), 0, buffer, offset, 4); offset += 4;
			//SessionID
			Array.Copy(BitConverter.GetBytes(SessionID), 0, buffer, offset, 8); offset += 8;
			//SessionHitIndex
			Array.Copy(BitConverter.GetBytes(SessionHitIndex), 0, buffer, offset, 4); offset += 4;
			//DateTime
			Array.Copy(BitConverter.GetBytes(LogTime.ToFileTime()), 0, buffer, offset, 8); offset += 8;

			//--conditionals
			if (0 != (dataFlags & (long)DataFlags.UriStemExists))
			{
				// Optional fields follow in this exact order, which Load repeats; for a size with
				// two forms, only the flagged form is written.
				Array.Copy(BitConverter.GetBytes(URIStemID), 0, buffer, offset, 4); offset += 4;
			}
			if (0 != (dataFlags & (long)DataFlags.ProtocolStatusExists))
			{
				Array.Copy(BitConverter.GetBytes((short)ProtocolStatus), 0, buffer, offset, 2); offset += 2;
			}
			if (0 != (dataFlags & (long)DataFlags.Win32StatusExists_16B))
			{
				Array.Copy(BitConverter.GetBytes((short)Win32Status), 0, buffer, offset, 2); offset += 2;
			}
			if (0 != (dataFlags & (long)DataFlags.Win32StatusExists_64B))
			{
				Array.Copy(BitConverter.GetBytes(Win32Status), 0, buffer, offset, 8); offset += 8;
			}
			if (0 != (dataFlags & (long)DataFlags.BytesSentExists_32B))
			{
				Array.Copy(BitConverter.GetBytes(BytesSent), 0, buffer, offset, 4); offset += 4;
			}
			if (0 != (dataFlags & (long)DataFlags.BytesSentExists_16B))
			{
				Array.Copy(BitConverter.GetBytes((short)BytesSent), 0, buffer, offset, 2); offset += 2;
			}
			if (0 != (dataFlags & (long)DataFlags.BytesReceivedExists_32B))
			{
				Array.Copy(BitConverter.GetBytes(BytesReceived), 0, buffer, offset, 4); offset += 4;
			}
			if (0 != (dataFlags & (long)DataFlags.BytesReceivedExists_16B))
			{
				Array.Copy(BitConverter.GetBytes((short)BytesReceived), 0, buffer, offset, 2); offset += 2;
			}
			if (0 != (dataFlags & (long)DataFlags.TimeTakenMSExists))
			{
				Array.Copy(BitConverter.GetBytes(TimeTakenMS), 0, buffer, offset, 4); offset += 4;
			}
			if (0 != (dataFlags & (long)DataFlags.DateReferrerIDExists))
			{
				Array.Copy(BitConverter.GetBytes(ReferrerID), 0, buffer, offset, 4); offset += 4;
			}
			if (0 != (dataFlags & (long)DataFlags.CacheHitExists))
			{
				buffer[offset++] = (byte)CacheHit;
			}
			if (0 != (dataFlags & (long)DataFlags.MethodExists))
			{
				buffer[offset++] = (byte)Method;
			}
			if (0 != (dataFlags & (long)DataFlags.UserNameExists))
			{
				Array.Copy(BitConverter.GetBytes(UsernameID), 0, buffer, offset, 4); offset += 4;
			}
			if (0 != (dataFlags & (long)DataFlags.ProtocolVersionExists))
			{
				buffer[offset++] = (byte)ProtocolVersion;
			}

			// Writes only the filled part, so the bytes written number 2 + DataLength.
			writer.Write(buffer, 0, offset);
		}
		//=======================
		public override void Load(BinaryReader reader)
		{
			// Fields whose flag is clear are not touched, so a reused Hit keeps its earlier values
			// in them unless Clear runs first; ClientIPID, HostID and the other IDs that are not
			// in the record are also left alone.
			int[] intBuffer = new int[1];
			long[] longBuffer = new long[1];
			short[] shortBuffer = new short[1];
			int offset = 0;

			int recordLength;
			long dataFlag;

			//Length in bytes
			recordLength = (int)reader.ReadInt16();

			byte[] buffer = new byte[recordLength];
			buffer = reader.ReadBytes(recordLength);

			Buffer.BlockCopy(buffer, offset, intBuffer, 0, 4);
			// Only 32 bits of flags are stored, matching the (int) cast in WriteMethod2.
			dataFlag = intBuffer[0];
			offset += 4;

			Buffer.BlockCopy(buffer, offset, longBuffer, 0, 8); SessionID = longBuffer[0];
			offset += 8;
			Buffer.BlockCopy(buffer, offset, intBuffer, 0, 4); SessionHitIndex = intBuffer[0];
			offset += 4;

			Buffer.BlockCopy(buffer, offset, longBuffer, 0, 8);
			// FromFileTime returns local time, reversing the ToFileTime call made on save.
			LogTime = DateTime.FromFileTime(longBuffer[0]);
			offset += 8;

			//--conditionals
			if (0 != (dataFlag & (long)DataFlags.UriStemExists))
			{
				Buffer.BlockCopy(buffer, offset, intBuffer, 0, 4); URIStemID = intBuffer[0]; offset += 4;
			}
			if (0 != (dataFlag & (long)DataFlags.ProtocolStatusExists))
			{
				Buffer.BlockCopy(buffer, offset, shortBuffer, 0, 2); ProtocolStatus = shortBuffer[0]; offset += 2;
			}
			if (0 != (dataFlag & (long)DataFlags.Win32StatusExists_16B))
			{
				Buffer.BlockCopy(buffer, offset, shortBuffer, 0, 2); Win32Status = shortBuffer[0]; offset += 2;
			}
			if (0 != (dataFlag & (long)DataFlags.Win32StatusExists_64B))
			{
				Buffer.BlockCopy(buffer, offset, longBuffer, 0, 8); Win32Status = longBuffer[0]; offset += 8;
			}
			if (0 != (dataFlag & (long)DataFlags.BytesSentExists_32B))
			{
				Buffer.BlockCopy(buffer, offset, intBuffer, 0, 4); BytesSent = intBuffer[0]; offset += 4;
			}
			if (0 != (dataFlag & (long)DataFlags.BytesSentExists_16B))
			{
				Buffer.BlockCopy(buffer, offset, shortBuffer, 0, 2); BytesSent = shortBuffer[0]; offset += 2;
			}
			if (0 != (dataFlag & (long)DataFlags.BytesReceivedExists_32B))
			{
				Buffer.BlockCopy(buffer, offset, intBuffer, 0, 4); BytesReceived = intBuffer[0]; offset += 4;
			}
			if (0 != (dataFlag & (long)DataFlags.BytesReceivedExists_16B))
			{
				Buffer.BlockCopy(buffer, offset, shortBuffer, 0, 2); BytesReceived = shortBuffer[0]; offset += 2;
			}
			if (0 != (dataFlag & (long)DataFlags.TimeTakenMSExists))
			{
				Buffer.BlockCopy(buffer, offset, intBuffer, 0, 4); TimeTakenMS = intBuffer[0]; offset += 4;
			}
			if (0 != (dataFlag & (long)DataFlags.DateReferrerIDExists))
			{
				Buffer.BlockCopy(buffer, offset, intBuffer, 0, 4); ReferrerID = intBuffer[0]; offset += 4;
			}
			if (0 != (dataFlag & (long)DataFlags.CacheHitExists))
			{
				CacheHit = (CacheHitType)buffer[offset]; offset++;
			}
			if (0 != (dataFlag & (long)DataFlags.MethodExists))
			{
				Method = (ProtocolMethod)buffer[offset]; offset++;
			}
			if (0 != (dataFlag & (long)DataFlags.UserNameExists))
			{
				Buffer.BlockCopy(buffer, offset, intBuffer, 0, 4); UsernameID = intBuffer[0]; offset += 4;
			}
			if (0 != (dataFlag & (long)DataFlags.ProtocolVersionExists))
			{
				ProtocolVersion = (ProtocolVersion)buffer[offset]; offset++;
			}
		}
		//=======================
		public override void Clear()
		{
			// Resets the values and IDs to their initial defaults; ClientIPID and UserAgentID go
			// through their setters, which mark the session string stale. SessionID and
			// FirstHitOnThisURLForSession are not touched.
			LogTime = DateTime.MinValue;
			_URIQuery = string.Empty;
			ProtocolStatus = 0;
			Win32Status = 0;
			BytesSent = 0;
			BytesReceived = 0;
			TimeTakenMS = 0;
			CacheHit = CacheHitType.CacheMiss;
			Method = ProtocolMethod.MethodOther;
			ServerIP = string.Empty;
			ServerPort = 0;
			Cookie = string.Empty;
			ProtocolVersion = ProtocolVersion.OtherVersion;

			ClientIPID = -1;
			UsernameID = -1;
			HostID = -1;
			URIStemID = -1;
			ServerDNSID = -1;
			ClientDNSID = -1;
			UserAgentID = -1;
			SiteNameID = -1;
			ComputerNameID = -1;
			ReferrerID = -1;
			SessionHitIndex = -1;
			SpiderID = -1;
		}
		//=======================
	}
}
