/*
 * Describes one search engine and pulls the search phrase out of a referrer URL. GetSearchPhrase
 * finds the first QueryKeys marker in the lower-cased URL and cuts the value up to the next '&' or
 * '#'. It then URL-decodes that value with the encoding named by an EncodingKeywords parameter, if
 * one yields a usable encoding, or else with the default encoding. CompareTo sorts engines by
 * descending Priority.
 */
using System;
using System.Text;
using System.Web;
using SStatSvc;
using SStatSvc.Utility;


namespace SStatSvc.Config
{
	/// <summary>
	///		The details about a search engine.
	/// </summary>
	public class SearchEngineInfo : IComparable
	{
		static HttpUtility webUtility = new HttpUtility();
		private string defaultEncodingName = "utf-8";
		private Encoding defaultEncoding = Encoding.UTF8;		// By default we will use UTF-8, but search engines will usually specify encodings
		public string Name;
		public string DefaultEncodingName
		{
			get
			{
				return defaultEncodingName;
			}
			// An unknown name makes GetEncoding throw, and the empty catch leaves both the name
			// and the encoding unchanged.
			set
			{
				try
				{
					Encoding chkEncoding = Encoding.GetEncoding(value);
					if(chkEncoding != null)
					{
						defaultEncoding = chkEncoding;
						defaultEncodingName = value;
					}
				}
				catch
				{}
			}
		}
		public int Priority = 5;
		public string[] StemParts;
		public string[] QueryKeys;
		public string[] EncodingKeywords;
		public int CompareTo(object obj) 
		{
			// Negated so that sorting puts the higher Priority first, e.g. 9 before 5.
			return (-1 * Priority.CompareTo(((SearchEngineInfo)obj).Priority));
		}
		public string GetSearchPhrase(string uri)
		{
			int pos;
			int endpos;
			string phrase = "";
			// Keywords are matched against this lower-cased copy, so an upper-case key never
			// matches; the text is cut from the original uri, so the phrase keeps its case.
			string origUri = uri.ToLower(System.Globalization.CultureInfo.InvariantCulture);
			Encoding useEncoding = defaultEncoding;

			if(EncodingKeywords != null && EncodingKeywords.Length > 0)
			{
				int tmpPos;
				int tmpEndPos;
				string tmpPhrase = "";
				foreach(string encPhrase in EncodingKeywords)
				{
					tmpPos = origUri.IndexOf(encPhrase) + encPhrase.Length;
					// A missing keyword makes IndexOf return -1, which pushes tmpPos below
					// encPhrase.Length; tmpPos equal to the URL length means the keyword ends the
					// URL and has no value.
					if(tmpPos >= encPhrase.Length && tmpPos < origUri.Length)
					{
						tmpEndPos = origUri.IndexOfAny(new char[]{'&','#'},tmpPos);
						if(tmpEndPos == -1)
						{
							tmpPhrase = uri.Substring(tmpPos);
						}
						else
						{
							tmpPhrase = uri.Substring(tmpPos,tmpEndPos-tmpPos);
						}
						tmpPhrase = System.Web.HttpUtility.UrlDecode(tmpPhrase).Trim();
						// The value is tried first as an encoding name and then as a numeric code
						// page, e.g. "1252"; the first keyword that yields an encoding ends the
						// search.
						try
						{
							Encoding chkEncoding = Encoding.GetEncoding(tmpPhrase);
							if(chkEncoding != null)
							{
								useEncoding = chkEncoding;
								break;
							}
						}
						catch
						{
							try
							{
								Encoding chkEncoding = Encoding.GetEncoding(Convert.ToInt32(tmpPhrase));
								if(chkEncoding != null)
								{
									useEncoding = chkEncoding;
									break;
								}
							}
							catch
							{}
						}
					}
				}
			}
			// Keys are tried in order, and the first one found decides the result; e.g. key "q="
			// in "...?q=red+shoes&hl=en" gives "red shoes".
			foreach(string key in QueryKeys)
			{
				pos = origUri.IndexOf(key)+key.Length;
				if(pos >= key.Length && pos < origUri.Length)
				{
					endpos = origUri.IndexOfAny(new char[]{'&','#'},pos);
					if(endpos == -1)
					{
						phrase = uri.Substring(pos);
					}
					else
					{
						phrase = uri.Substring(pos,endpos-pos);
					}
					// Remove percent encoding and convert plus signs to spaces.  Use actual encoding
					phrase = System.Web.HttpUtility.UrlDecode(phrase,useEncoding).Trim();
					return phrase;
				}
			}
			// None of the keys appears with a value after it.
			return "";
		}
		public static char[] KeywordSplits = new char[]{' ','+',',',';','&','"','?'};		// URL spaces are + signs
	}
}
