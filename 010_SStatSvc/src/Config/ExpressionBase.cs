/*
 * Classifies user-agent strings by matching them against wildcard patterns read from
 * UserAgentDef.xml. ExpressionBase lowercases a pattern, splits it on * and ?, and checks that the
 * literal pieces occur in order. Its subclasses carry the label that a match yields.
 * MasterUserAgentList, used through its static instance, rebuilds its pattern lists when the file
 * has changed, but checks at most every ten minutes after a reload. It sorts each list so that the
 * first match in a scan wins. Results are cached per raw user-agent string, and both caches are
 * emptied on every reload.
 */
using System;
using System.Collections.Generic;
using System.Text;

namespace SStatSvc.Config
{
	/// <summary>
	/// Simple pattern matching class for the spider class.
	/// </summary>
	public class ExpressionBase : System.IComparable
	{
		private string _Expression = "";
		/// <summary>
		/// Literal pieces between wildcards, kept in step with _Expression by the setter; while
		/// empty, IsMatch returns true for any input.
		/// </summary>
		private string[] _ExpressionParts = new string[0];

		/// <summary>
		/// Primary sort key in CompareTo: lower values are tried first. A missing Order attribute
		/// becomes 0 through Convert.ToInt32.
		/// </summary>
		public int Order = 1000;

		/// <summary>
		/// Expression property. Simple wildcard comparisons allowed via * and ? characters.
		/// </summary>
		/// <value></value>
		public string Expression
		{
			get { return _Expression; }
			set
			{
				// A null value throws here; in Load that exception is caught per record, logged,
				// and the record is skipped.
				_Expression = value.ToLower();
				// Both wildcards split alike, e.g. "*bot?spider*" gives "", "bot", "spider", "".
				// The empty pieces are skipped by IsMatch.
				_ExpressionParts = _Expression.Split('*', '?');
			}
		}

		/// <summary>
		/// Matching function. This simple pattern matching function is case insensitive.
		/// </summary>
		/// <param name="val">The value to compare agains the expression.</param>
		/// <returns>True if the passed string matches the expression, otherwise false.</returns>
		public bool IsMatch(string val)
		{
			// Search start for the next piece, so pieces must appear in pattern order without
			// overlapping.
			int i = 0;
			int Pos;

			foreach (string element in _ExpressionParts)
			{
				if (element.Length > 0)
				{
					// val is not lowercased here; Lookup and IsSpider lowercase it first. Example:
					// pieces "mozilla", "windows" against "mozilla/5.0 (windows)" are found at 0
					// and then at 13.
					Pos = val.IndexOf(element, i);
					if (Pos == -1)
						return false;
					i = Pos + element.Length;
				}
			}

			// No anchoring: a pattern without a leading or trailing * still matches text anywhere
			// in val.
			return true;
		}
		
		public int CompareTo(object obj)
		{

			ExpressionBase refobj = (ExpressionBase)obj;

			if (refobj.Order != this.Order)
			{
				// Example: Order 10 sorts before Order 20 whatever the patterns are.
				return this.Order.CompareTo(refobj.Order);

			}
			else
			{
				if (this._Expression.Length != refobj._Expression.Length)
				{
					// With equal Order, longer patterns sort first: "*googlebot*" (11) against
					// "*bot*" (5) returns -6, so the more specific one is tried first.
					return refobj._Expression.Length - this._Expression.Length;
				}
				else
				{
					return this._Expression.CompareTo(refobj._Expression);
				}
			}
		}

	}
	public class BrowserExpression : ExpressionBase
	{
		public string Browser = "";
		public string BrowserVersion = "";

	}
	public class PlatformExpression : ExpressionBase
	{
		public string Platform = "";
		public string PlatformVersion = "";
	}
	public class VendorExpression : ExpressionBase
	{
		public string Vendor = "";
		public string VendorVersion = "";
	}
	public class SpiderExpression : ExpressionBase
	{
		/// <summary>
		/// Returned as spiderName by IsSpider and used as the browser by Lookup.
		/// </summary>
		public string Name = "";
	}

	public class MasterUserAgentList
	{
		public static MasterUserAgentList instance = new MasterUserAgentList();
		
		/// <summary>
		/// Returns a copy, so callers cannot change the live list.
		/// </summary>
		public SpiderExpression[] Spiders
		{
			get { return spiderList.ToArray(); }
		}
		
		/// <summary>
		/// MinValue makes the first Load go ahead.
		/// </summary>
		private System.DateTime LastLoaded = System.DateTime.MinValue;
		private object locker = "UserAgentListLocker";
		
		private List<BrowserExpression> Browsers = new List<BrowserExpression>();
		private List<PlatformExpression> Platforms = new List<PlatformExpression>();
		private List<VendorExpression> Vendors = new List<VendorExpression>();
		private List<SpiderExpression> spiderList = new List<SpiderExpression>();
		
		/// <summary>
		/// Spider results keyed by the raw, unlowercased user agent; guarded by rwLock, separate
		/// from QuickList.
		/// </summary>
		private Dictionary<string, SpiderResultItem> spiderResultsDict = new Dictionary<string, SpiderResultItem>();
		private class SpiderResultItem
		{
			public bool isSpider;
			public string spiderName = "";
		}
		private System.Threading.ReaderWriterLock rwLock = new System.Threading.ReaderWriterLock();
		/// <summary>
		/// Marker stored as browser or platform when no pattern matched or no user agent was given.
		/// </summary>
		public const string UNKNOWNAGENT = "BC64A5A6276440f6AF7830FA776D157C";
		public const string UNKNOWNAGENTLONG = "32AAA9623EC348afB5AF8ECE5B7D452D";
		private UserAgentInfo ua_Blank = new UserAgentInfo();
		
		public MasterUserAgentList()
		{
			ua_Blank = new UserAgentInfo();
			ua_Blank.browser = UNKNOWNAGENT;
			ua_Blank.platform = UNKNOWNAGENT;
		}
		
		private System.DateTime UserListUpdateTime
		{
			get
			{
				return SStatSvc.Resources.ResourceTextFile.LastWriteTime("UserAgentDef.xml");
			}
		}
		
		public void Load()
		{
			var now = System.DateTime.Now;
			var diff = now.Subtract(LastLoaded);
			// Throttle: the file time is checked only when ten minutes have passed since the last
			// successful reload.
			if (diff.TotalMinutes < 10)
			{
				return;
			}
			else
			{
				lock (locker)
				{
					// Unchanged file since the last reload: keep the current lists.
					if (UserListUpdateTime <= LastLoaded)
					{
						return;
					}
					string TheFile = SStatSvc.Resources.ResourceTextFile.Load("UserAgentDef.xml", true);
					List<BrowserExpression> newBrowsers = new List<BrowserExpression>();
					List<PlatformExpression> newPlatforms = new List<PlatformExpression>();
					List<VendorExpression> newVendors = new List<VendorExpression>();
					List<SpiderExpression> newSpiders = new List<SpiderExpression>();
					System.IO.MemoryStream ms = null;
					System.Xml.XmlTextReader reader = null;
					try
					{

						ms = new System.IO.MemoryStream(System.Text.Encoding.ASCII.GetBytes(TheFile), false);
						reader = new System.Xml.XmlTextReader(ms);
						// Disables resolution of external entities and DTDs while parsing.
						reader.XmlResolver = null;
						while (reader.Read())
						{
							if (reader.NodeType == System.Xml.XmlNodeType.Element)
							{
								// Per-record try, so one bad element is logged and skipped while
								// the rest still load.
								try
								{
									switch (reader.Name)
									{
										case "Browser":
											BrowserExpression BE = new BrowserExpression();
											BE.Expression = reader.GetAttribute("Expression");
											BE.Browser = reader.GetAttribute("Browser");
											BE.BrowserVersion = reader.GetAttribute("BrowserVersion");
											BE.Order = System.Convert.ToInt32(reader.GetAttribute("Order"));
											// Records are collected into new lists, which replace
											// the entries loaded earlier once the load completes.
											newBrowsers.Add(BE);
											break;
										case "Platform":
											PlatformExpression PE = new PlatformExpression();
											PE.Expression = reader.GetAttribute("Expression");
											PE.Platform = reader.GetAttribute("Platform");
											PE.PlatformVersion = reader.GetAttribute("PlatformVersion");
											PE.Order = System.Convert.ToInt32(reader.GetAttribute("Order"));
											newPlatforms.Add(PE);
											break;
										case "Vendor":
											VendorExpression VE = new VendorExpression();
											VE.Expression = reader.GetAttribute("Expression");
											VE.Vendor = reader.GetAttribute("Vendor");
											VE.VendorVersion = reader.GetAttribute("VendorVersion");
											VE.Order = System.Convert.ToInt32(reader.GetAttribute("Order"));
											newVendors.Add(VE);
											break;
										case "Spider":
											SpiderExpression SE = new SpiderExpression();
											SE.Expression = reader.GetAttribute("Expression");
											SE.Name = reader.GetAttribute("Name");
											SE.Order = System.Convert.ToInt32(reader.GetAttribute("Order"));
											newSpiders.Add(SE);
											break;
									}
								}
								catch (System.Exception ex)
								{
									SStatSvc.Utility.Log.Trace("Could not load a record in UserAgentDef.xml: exception was " + ex.ToString());
								}
							}
						}
					}
					finally
					{
						if (reader != null)
						{
							reader.Close();
						}
						if (ms != null)
						{
							ms.Close();
						}
					}
					// Uses ExpressionBase.CompareTo: Order, then longer pattern, then text. This
					// order is what makes the first-match scans correct.
					newBrowsers.Sort();
					newPlatforms.Sort();
					newVendors.Sort();
					newSpiders.Sort();
					// Whole lists are swapped in at once, so a scan running now keeps its old list
					// intact.
					Browsers = newBrowsers;
					Platforms = newPlatforms;
					Vendors = newVendors;
					spiderList = newSpiders;
					// Cached lookups came from the old lists, so both caches are discarded;
					// QuickList is cleared under locker, as in GetUserAgentInfo.
					QuickList.Clear();
					rwLock.AcquireWriterLock(-1);
					try
					{
						spiderResultsDict.Clear();
					}
					finally
					{
						rwLock.ReleaseWriterLock();
					}
					LastLoaded = System.DateTime.Now;
				}
			}
		}
		
		/// <summary>
		/// Returns a cached answer when one exists; otherwise it scans spiderList and caches the
		/// result, whether it matched or not.
		/// </summary>
		public bool IsSpider(string userAgent, out string spiderName)
		{
			rwLock.AcquireReaderLock(-1);
			try
			{
				SpiderResultItem item;
				if (spiderResultsDict.TryGetValue(userAgent, out item))
				{
					spiderName = item.spiderName;
					return item.isSpider;
				}
			}
			finally
			{
				rwLock.ReleaseReaderLock();
			}
			// The scan runs without the lock; two threads may compute the same key, and the
			// indexer assignment below overwrites rather than throwing.
			bool isSpider = false;
			spiderName = "";

			//	The + characters are messing with string matching
			string ua = userAgent.ToLower().Replace('+', ' ');

			// The first match in sorted order decides the name.
			foreach (SpiderExpression SE in spiderList)
			{
				if (SE.IsMatch(ua))
				{
					spiderName = SE.Name;
					isSpider = true;
					break;
				}
			}
			rwLock.AcquireWriterLock(-1);
			try
			{
				spiderResultsDict[userAgent] = new SpiderResultItem() { isSpider = isSpider, spiderName = spiderName };
			}
			finally
			{
				rwLock.ReleaseWriterLock();
			}
			return isSpider;
		}
		
		private static Dictionary<string, UserAgentInfo> QuickList = new Dictionary<string, UserAgentInfo>(1000);
		
		private UserAgentInfo Lookup(string useragent)
		{
			UserAgentInfo info = new UserAgentInfo();

			// May rebuild the lists before they are scanned.
			Load();
			//	The + characters are messing with string matching
			useragent = useragent.ToLower().Replace('+', ' ');

			foreach (SpiderExpression SE in spiderList)
			{
				if (SE.IsMatch(useragent))
				{
					info.isSpider = true;
					info.browserversion = "";
					info.browser = SE.Name;
					break;
				}
			}
			// Spider matches skip the browser and platform scans, so the platform falls through to
			// UNKNOWNAGENT.
			if (!info.isSpider)
			{
				foreach (BrowserExpression BE in Browsers)
				{
					if (BE.IsMatch(useragent))
					{
						info.browser = BE.Browser;
						info.browserversion = BE.BrowserVersion;
						break;
					}
				}
				foreach (PlatformExpression PE in Platforms)
				{
					if (PE.IsMatch(useragent))
					{
						// Example: Platform "Windows" with an empty version gives "Windows" after
						// Trim.
						info.platform = (PE.Platform + " " + PE.PlatformVersion).Trim();
						break;
					}
				}

			}
			if (info.browser.Length == 0)
			{
				info.browser = UNKNOWNAGENT;
			}
			if (info.platform.Length == 0)
			{
				info.platform = UNKNOWNAGENT;
			}
			return info;
		}
		
		public UserAgentInfo GetUserAgentInfo(string useragent)
		{
			if (String.IsNullOrEmpty(useragent))
			{
				// The same shared instance is returned for every null or empty input.
				return ua_Blank;
			}
			else
			{
				UserAgentInfo info;
				// Reads and writes of this Dictionary both happen under the lock.
				bool found;
				lock (locker)
				{
					found = QuickList.TryGetValue(useragent, out info);
				}
				if (!found)
				{
					// Lookup runs outside the lock so slow scans do not block other lookups.
					info = Lookup(useragent);
					lock (locker)
					{
						QuickList[useragent] = info;
					}
				}
				return info;
			}
		}

	}
}
