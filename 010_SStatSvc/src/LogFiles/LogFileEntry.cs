using System;
using SStatSvc.Config;

namespace SStatSvc.LogFiles
{
	/// <summary>
	/// One request of a web log, in the fields the log formats share; a field the log does not
	/// carry keeps its default.
	/// </summary>
	public class LogFileEntry
	{
		public DateTime LogTime=DateTime.MinValue;
		public string ClientIP="";
		public string UserName="";
		public string SiteName="";
		public string ComputerName="";
		public string ServerIP="";
		public int ServerPort=0;
		public ProtocolMethod Method=ProtocolMethod.MethodOther;
		public string URIStem="";
		public string URIQuery="";
		public int ProtocolStatus=0;
		public long Win32Status=0;
		public int BytesSent=0;
		public int BytesReceived=0;
		public int TimeTakenMS=0;
		public ProtocolVersion ProtocolVersion=ProtocolVersion.OtherVersion;
		public string Host="";
		public string UserAgent="";
		public string Cookie="";
		public string Referrer="";
		public CacheHitType CacheHit=CacheHitType.CacheMiss;
		public string ServerDNS="";
		public string ClientDNS="";

		/// <summary>
		/// Applies the site's import rules: the stem is cut at its first ';' when the site strips
		/// after semicolons, and query items named in the site's random query strings are dropped.
		/// </summary>
		public void Filter(SiteSettings details){
			if(details.StripAfterSemicolon){
				int i=URIStem.IndexOf(';');
				if(i>=0)URIStem=URIStem.Substring(0,i);
			}
			if(URIQuery.Length>0 && details.RandomQuerystrings.Trim().Length>0){
				string [] names=details.RandomQuerystrings.Split(new char [] {',',';',' ','\r','\n','\t'},StringSplitOptions.RemoveEmptyEntries);
				System.Text.StringBuilder sb=new System.Text.StringBuilder();
				foreach(string item in URIQuery.Split('&')){
					string name=item.Split(new char [] {'='},2)[0];
					if(Array.Exists(names,n => string.Compare(n,name,true)==0))continue;
					if(sb.Length>0)sb.Append('&');
					sb.Append(item);
				}
				URIQuery=sb.ToString();
			}
		}
	}
}
