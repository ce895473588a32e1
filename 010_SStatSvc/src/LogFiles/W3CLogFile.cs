using System;
using System.Collections;
using System.Globalization;
using System.IO;
using System.Text;
using SStatSvc.Config;
using SStatSvc.LogFiles.Smarter.Lookups;
using SStatSvc.Utility;

namespace SStatSvc.LogFiles
{
	/// <summary>
	/// Reads and writes W3C extended logs: space separated fields in the order the last "#Fields:"
	/// directive gives, times in UTC. Lines that do not parse count as bad records.
	/// </summary>
	public class W3CLogFile : LogFile
	{
		private const string FieldsDirective="#Fields:";
		private const string DefaultFields="#Fields: date time s-sitename s-computername s-ip cs-method cs-uri-stem cs-uri-query s-port cs-username c-ip cs-version cs(User-Agent) cs(Cookie) cs(Referer) cs-host sc-status sc-win32-status sc-bytes cs-bytes time-taken";

		private long CurrentPosition=0;
		private Stream fs=null;
		private StreamReader sr=null;
		private StreamWriter sw=null;
		private DataTypeFlags [] Fields=new DataTypeFlags[0];

		/// <summary>
		/// The "#Fields:" line the records now being read follow; stored with the file's history so
		/// that a resumed read knows the fields.
		/// </summary>
		public string LastFieldDefinition="";

		public long Position{
			get{
				return this.CurrentPosition;
			}
		}

		public W3CLogFile(SiteSettings detailsIn):base(detailsIn,""){
		}

		public void Open(string path,FileAccess access){
			Close();
			LineOffset=0;
			ThisPath=path;
			BadRecordCount=0;
			GoodRecordCount=0;
			CurrentPosition=0;
			Fields=new DataTypeFlags[0];
			LastFieldDefinition="";
			if(access==FileAccess.Read)
				fs=FileHelper.SafeOpenFile(path,FileMode.Open,access);
			else
				fs=FileHelper.SafeOpenFile(path,FileMode.Create,access);
			if((access&FileAccess.Read)>0){
				sr=new LogLineReader(fs);
			}
			if((access&FileAccess.Write)>0){
				sw=new StreamWriter(fs);
			}
		}
		public override void Close(){
			// The writer goes first: its buffered lines are flushed before the shared stream closes.
			if(sw!=null){
				sw.Close();
				sw=null;
			}
			if(sr!=null){
				sr.Close();
				sr=null;
			}
			if(fs!=null){
				fs.Close();
				fs=null;
			}
		}

		public void Seek(long pos){
			if(sr==null || sr.BaseStream==null)return;
			sr.BaseStream.Seek(pos,SeekOrigin.Begin);
			this.CurrentPosition=pos;
		}

		/// <summary>
		/// Takes the field order from a "#Fields:" directive; any other text leaves the fields as
		/// they are.
		/// </summary>
		public void ParseFullDirectiveLine(string line){
			if(line==null || !line.StartsWith(FieldsDirective,StringComparison.OrdinalIgnoreCase))return;
			string [] names=line.Substring(FieldsDirective.Length).Split(new char [] {' ','\t'},StringSplitOptions.RemoveEmptyEntries);
			Fields=new DataTypeFlags[names.Length];
			for(int i=0;i<names.Length;i++){
				Fields[i]=FieldType(names[i]);
			}
			LastFieldDefinition=line;
		}

		private static DataTypeFlags FieldType(string name){
			switch(name.ToLowerInvariant()){
				case "date": return DataTypeFlags.datePart;
				case "time": return DataTypeFlags.timePart;
				case "s-ip": return DataTypeFlags.s_ip;
				case "s-port": return DataTypeFlags.s_port;
				case "c-ip": return DataTypeFlags.c_ip;
				case "cs-username": return DataTypeFlags.cs_username;
				case "s-sitename": return DataTypeFlags.s_sitename;
				case "s-computername": return DataTypeFlags.s_computername;
				case "cs-method": return DataTypeFlags.cs_method;
				case "cs-uri-stem": return DataTypeFlags.cs_uri_stem;
				case "cs-uri-query": return DataTypeFlags.cs_uri_query;
				case "sc-status": return DataTypeFlags.sc_status;
				case "sc-win32-status": return DataTypeFlags.sc_win32_status;
				case "sc-bytes": return DataTypeFlags.sc_bytes;
				case "cs-bytes": return DataTypeFlags.cs_bytes;
				case "time-taken": return DataTypeFlags.time_taken;
				case "cs-version": return DataTypeFlags.cs_version;
				case "cs-host": return DataTypeFlags.cs_host;
				case "cs(user-agent)": return DataTypeFlags.cs_User_Agent;
				case "cs(cookie)": return DataTypeFlags.cs_Cookie;
				case "cs(referer)": return DataTypeFlags.cs_Referer;
				case "sc(cache-hit)": return DataTypeFlags.cache_hit;
				case "s-dns": return DataTypeFlags.s_dns;
				case "c-dns": return DataTypeFlags.c_dns;
			}
			return DataTypeFlags.unknown;
		}

		public override LogFileEntry Read(){
			LogFileEntry entry=null;
			if(sr==null)return null;
			do{
				string line=sr.ReadLine();
				if(line==null)return null;
				this.CurrentPosition=sr.BaseStream.Position;
				this.LineOffset++;
				line=line.Replace('\0',' ');
				if(line.Trim().Length==0)continue;
				// Directives are not records; a "#Fields:" line sets the fields of the records after it.
				if(line.StartsWith("#")){
					ParseFullDirectiveLine(line);
					continue;
				}
				entry=ImportLine(line);
			}while(entry==null);
			return entry;
		}

		private LogFileEntry ImportLine(string line){
			try{
				string [] parts=line.Split(new char [] {' ','\t'},StringSplitOptions.RemoveEmptyEntries);
				if(Fields.Length==0 || parts.Length<Fields.Length){
					BadRecordCount++;
					return null;
				}
				LogFileEntry entry=new LogFileEntry();
				string date=null;
				string time=null;
				for(int i=0;i<Fields.Length;i++){
					string item=parts[i];
					if(item=="-")continue;
					switch(Fields[i]){
						case DataTypeFlags.datePart: date=item; break;
						case DataTypeFlags.timePart: time=item; break;
						case DataTypeFlags.s_ip: entry.ServerIP=item; break;
						case DataTypeFlags.s_port: entry.ServerPort=SimpleParseInt32(item); break;
						case DataTypeFlags.c_ip: entry.ClientIP=item; break;
						case DataTypeFlags.cs_username: entry.UserName=item; break;
						case DataTypeFlags.s_sitename: entry.SiteName=item; break;
						case DataTypeFlags.s_computername: entry.ComputerName=item; break;
						case DataTypeFlags.cs_method: entry.Method=StringToProtocolMethod(item); break;
						case DataTypeFlags.cs_uri_stem: entry.URIStem=item; break;
						case DataTypeFlags.cs_uri_query: entry.URIQuery=item; break;
						case DataTypeFlags.sc_status: entry.ProtocolStatus=SimpleParseInt16(item); break;
						case DataTypeFlags.sc_win32_status: entry.Win32Status=SimpleParseInt64(item); break;
						case DataTypeFlags.sc_bytes: entry.BytesSent=SimpleParseInt32(item); break;
						case DataTypeFlags.cs_bytes: entry.BytesReceived=SimpleParseInt32(item); break;
						case DataTypeFlags.time_taken: entry.TimeTakenMS=SimpleParseInt32(item); break;
						case DataTypeFlags.cs_version: entry.ProtocolVersion=StringToProtocolVersion(item); break;
						case DataTypeFlags.cs_host: entry.Host=item; break;
						case DataTypeFlags.cs_User_Agent: entry.UserAgent=item.Replace('+',' '); break;
						case DataTypeFlags.cs_Cookie: entry.Cookie=item; break;
						case DataTypeFlags.cs_Referer: entry.Referrer=item; break;
						case DataTypeFlags.cache_hit: entry.CacheHit=(SimpleParseInt32(item)!=0)?CacheHitType.CacheHit:CacheHitType.CacheMiss; break;
						case DataTypeFlags.s_dns: entry.ServerDNS=item; break;
						case DataTypeFlags.c_dns: entry.ClientDNS=item; break;
					}
				}
				// W3C times are UTC; a record without date and time is not a record.
				entry.LogTime=DateTime.ParseExact(date+" "+time,"yyyy-MM-dd HH:mm:ss",CultureInfo.InvariantCulture);
				if(entry.ClientIP.Length>0)Lookup_ClientIP.GetIPAddress(entry.ClientIP);
				GoodRecordCount++;
				return entry;
			}catch(Exception){
				BadRecordCount++;
				return null;
			}
		}

		public override void Write(LogFileEntry entry){
			if(LastFieldDefinition.Length==0){
				sw.WriteLine("#Version: 1.0");
				sw.WriteLine(DefaultFields);
				ParseFullDirectiveLine(DefaultFields);
			}
			sw.WriteLine(String.Format(CultureInfo.InvariantCulture,"{0:yyyy-MM-dd HH:mm:ss} {1} {2} {3} {4} {5} {6} {7} {8} {9} {10} {11} {12} {13} {14} {15} {16} {17} {18} {19}",
				entry.LogTime,
				Clean(entry.SiteName),
				Clean(entry.ComputerName),
				Clean(entry.ServerIP),
				ProtocolMethodToString(entry.Method),
				Clean(entry.URIStem),
				Clean(CleanQuery(entry.URIQuery)),
				entry.ServerPort,
				Clean(entry.UserName),
				Clean(entry.ClientIP),
				ProtocolVersionToString(entry.ProtocolVersion),
				Clean(entry.UserAgent),
				Clean(entry.Cookie),
				Clean(entry.Referrer),
				Clean(entry.Host),
				entry.ProtocolStatus,
				entry.Win32Status,
				entry.BytesSent,
				entry.BytesReceived,
				entry.TimeTakenMS));
			this.LineOffset++;
		}
	}
}
