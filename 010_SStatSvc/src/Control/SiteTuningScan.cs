/*
 * Crawls one site from its start address and records the problems found as the site's tuning
 * errors. Each Step takes one queued address, drops any over the maxPages limit for its kind,
 * reports progress through SettingsController.SetTuningProgress and fetches the address. Only
 * pages on the start host that answer 200 OK are examined: HTML for title, description, size, div
 * nesting and links, and the site's own style sheets and scripts for minification. Links found go
 * back through Add, which also removes duplicates. Finish comes after the last Step and reads the
 * status codes every fetch left behind.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Net;
using System.Text;
using System.Text.RegularExpressions;
using RalveLia.Config.ConfigFiles;
using RalveLia.Config.SiteTuning;
using SStatSvc.Communication;
using SStatSvc.Config;

namespace SStatSvc.Control
{
	/// <summary>
	/// One site tuning scan: fetches the site's pages from the start URL, following the links that
	/// stay on its host, within the site's tuning settings (MaxPages, MaxQueryPages), and records
	/// the problems each page and its links show. Each Step fetches one address.
	/// </summary>
	public class SiteTuningScan
	{
		public const int MaxMetaDescriptionLength = 160;
		public const int MaxNestedDivs = 10;
		public const int MaxPageBytes = 100 * 1024;

		private static readonly Regex TagRegex = new Regex(@"<(a|link|script|img|iframe|embed|source)\b[^>]*>", RegexOptions.IgnoreCase);
		private static readonly Regex TitleRegex = new Regex(@"<title[^>]*>(.*?)</title>", RegexOptions.IgnoreCase | RegexOptions.Singleline);
		private static readonly Regex MetaDescriptionRegex = new Regex(@"<meta\s[^>]*name\s*=\s*[""']?description\b[^>]*>", RegexOptions.IgnoreCase);
		private static readonly Regex DivRegex = new Regex(@"<(/?)div\b", RegexOptions.IgnoreCase);

		public readonly int SiteId;
		private readonly ConfigSiteTuning settings;
		private readonly Uri start;
		private readonly Queue<Uri> pending = new Queue<Uri>();
		/// <summary>
		/// HTTP status of each address fetched (0 when it could not be reached) and of each queued (-1).
		/// </summary>
		private readonly Dictionary<string, int> statusCodes = new Dictionary<string, int>();
		private readonly Dictionary<string, List<string>> pageLinks = new Dictionary<string, List<string>>();
		private readonly Dictionary<string, int> queryPages = new Dictionary<string, int>();
		/// <summary>
		/// The site's own style sheets and scripts the pages load, checked for minification.
		/// </summary>
		private readonly Dictionary<string, ErrorType> resources = new Dictionary<string, ErrorType>();
		private readonly SiteTuningErrors errors = new SiteTuningErrors();
		private long pages, externalPages, externalLinks;

		public SiteTuningScan(int siteId, ConfigSiteTuning settings)
		{
			SiteId = siteId;
			this.settings = settings;
			string url = settings.url;
			// "null" means no start URL was given, so the site's domain name is used over http; if
			// no site matches, url stays "null" and nothing is queued.
			if (url == "null")
				lock (ServiceWorker.AllSiteSettingsLocker)
					foreach (SiteSettings ss in ServiceWorker.AllSiteSettings)
						if (ss.SiteID == siteId)
							url = "http://" + ss.DomainName;
			// When no start address is queued, the first Step returns false, and Finish saves an
			// empty error list.
			if (Uri.TryCreate(url, UriKind.Absolute, out start) && (start.Scheme == Uri.UriSchemeHttp || start.Scheme == Uri.UriSchemeHttps))
				Add(start);
		}

		/// <summary>
		/// Milliseconds to wait between two fetches for the site's MaxPagesPerMinute.
		/// </summary>
		public int Delay
		{
			// With 20 pages per minute, 60000 / 20 gives 3000 ms; zero or less means no wait.
			get { return settings.maxPagesPerMinute > 0 ? 60000 / settings.maxPagesPerMinute : 0; }
		}

		private bool IsInternal(Uri uri)
		{
			// Only the host is compared: another scheme or port on the same host counts as
			// internal, and a subdomain counts as external.
			return string.Equals(uri.Host, start.Host, StringComparison.OrdinalIgnoreCase);
		}

		/// <summary>
		/// Queues an address not yet seen; a page's query string variants only up to MaxQueryPages.
		/// </summary>
		private void Add(Uri uri)
		{
			// statusCodes doubles as the set of addresses seen, so an address is queued at most
			// once.
			if (statusCodes.ContainsKey(uri.AbsoluteUri))
				return;
			if (IsInternal(uri) && uri.Query.Length > 0)
			{
				// Query variants are counted per address without its query: with maxQueryPages 2,
				// /list?p=1 and /list?p=2 are queued and /list?p=3 is dropped.
				string path = uri.GetLeftPart(UriPartial.Path);
				int count;
				queryPages.TryGetValue(path, out count);
				if (count >= settings.maxQueryPages)
					return;
				queryPages[path] = count + 1;
			}
			else if (!IsInternal(uri))
				externalLinks++;
			statusCodes[uri.AbsoluteUri] = -1;
			pending.Enqueue(uri);
		}

		/// <summary>
		/// Fetches the next address within the page limit; false when none is left.
		/// </summary>
		public bool Step()
		{
			Uri uri = null;
			while (pending.Count > 0 && uri == null)
			{
				uri = pending.Dequeue();
				// Internal and external addresses each have their own maxPages limit; the loop
				// skips those over it, so external ones can still be fetched after internal pages
				// ran out.
				if ((IsInternal(uri) ? pages : externalPages) >= settings.maxPages)
					uri = null;
			}
			if (uri == null)
				return false;
			// Progress is written before the counters change: pages fetched, addresses pending,
			// external pages, external links and the address now fetched.
			SettingsController.SetTuningProgress(SiteId, string.Format("Scanning,{0},{1},{2},{3},{4}", pages, pending.Count, externalPages, externalLinks, uri.AbsoluteUri), pages, externalPages);
			if (IsInternal(uri))
				pages++;
			else
				externalPages++;

			HttpWebResponse response = null;
			try
			{
				HttpWebRequest request = (HttpWebRequest)WebRequest.Create(uri);
				request.Timeout = 30000;
				request.UserAgent = "SSCollect site tuning";
				try
				{
					response = (HttpWebResponse)request.GetResponse();
				}
				catch (WebException ex)
				{
					// An HTTP error status throws WebException carrying the response, so a real
					// code such as 404 is recorded; a timeout or failed lookup has none and
					// records 0.
					response = ex.Response as HttpWebResponse;
				}
				statusCodes[uri.AbsoluteUri] = response == null ? 0 : (int)response.StatusCode;
				// External addresses are fetched only for their status codes.
				if (response != null && IsInternal(uri))
					Check(uri, response);
			}
			catch (Exception)
			{
				// Any other failure, including one inside Check, overwrites the code with 0, which
				// Finish counts as broken.
				statusCodes[uri.AbsoluteUri] = 0;
			}
			finally
			{
				if (response != null)
					response.Close();
			}
			return true;
		}

		private void AddError(Uri page, ErrorType type, ErrorPriority priority, params object[] parameters)
		{
			// Ids run from 1 in the order errors are added; DismissSiteTuningErrors matches on
			// them.
			errors.collections.Add(new SiteTuningError
			{
				id = errors.collections.Count + 1,
				url = page.AbsoluteUri,
				errorType = type,
				errorPriority = priority,
				errorParams = Array.ConvertAll(parameters, p => p.ToString())
			});
		}

		private void Check(Uri uri, HttpWebResponse response)
		{
			if (response.StatusCode == HttpStatusCode.Unauthorized)
				AddError(uri, ErrorType.PageRequiresAuthentication, ErrorPriority.Medium);
			// A requested http scheme that comes back with an https ResponseUri means the page
			// redirected to https.
			if (uri.Scheme == Uri.UriSchemeHttp && response.ResponseUri.Scheme == Uri.UriSchemeHttps)
				AddError(uri, ErrorType.OnlyAvailableOverHTTPS, ErrorPriority.Medium, response.ResponseUri.AbsoluteUri);
			if (response.StatusCode != HttpStatusCode.OK)
				return;

			byte[] body;
			using (Stream stream = response.GetResponseStream())
			using (MemoryStream ms = new MemoryStream())
			{
				stream.CopyTo(ms);
				body = ms.ToArray();
			}
			// The charset from the header decodes the body; UTF-8 is used when it is missing or
			// unknown.
			Encoding encoding = Encoding.UTF8;
			try
			{
				if (!string.IsNullOrEmpty(response.CharacterSet))
					encoding = Encoding.GetEncoding(response.CharacterSet);
			}
			catch (ArgumentException) { }
			string text = encoding.GetString(body);

			ErrorType resourceType;
			// Addresses in resources were registered by a page that linked them, so they are
			// checked as style sheets or scripts, not as pages.
			if (resources.TryGetValue(uri.AbsoluteUri, out resourceType))
			{
				// Collapsing comments and whitespace runs removes saved characters; for a
				// 1000-character script shrinking to 850, 150 * 10 > 1000 reports it, so more than
				// a tenth must be saved.
				int saved = text.Length - Regex.Replace(text, @"/\*.*?\*/|\s+", " ", RegexOptions.Singleline).Length;
				if (saved * 10 > text.Length)
					AddError(uri, resourceType, ErrorPriority.Low, body.Length, saved);
			}
			else if ((response.ContentType ?? "").ToLowerInvariant().Contains("html"))
				CheckPage(uri, text, body.Length);
		}

		private void CheckPage(Uri uri, string html, int size)
		{
			Match title = TitleRegex.Match(html);
			if (!title.Success || title.Groups[1].Value.Trim().Length == 0)
				AddError(uri, ErrorType.PageTitleMissing, ErrorPriority.High);
			Match meta = MetaDescriptionRegex.Match(html);
			// A description meta tag with no content attribute gives null and no error.
			string description = meta.Success ? Attribute(meta.Value, "content") : null;
			if (description != null && description.Length > MaxMetaDescriptionLength)
				AddError(uri, ErrorType.MetaDescriptionTooLong, ErrorPriority.Medium, description.Length, MaxMetaDescriptionLength);
			if (size > MaxPageBytes)
				AddError(uri, ErrorType.LargePageFileSize, ErrorPriority.Medium, size / 1024, MaxPageBytes / 1024);
			int depth = 0, maxDepth = 0;
			foreach (Match div in DivRegex.Matches(html))
			{
				// An opening div adds one and a closing div subtracts one, never going below zero;
				// three nested divs give maxDepth 3.
				depth = div.Groups[1].Value.Length == 0 ? depth + 1 : Math.Max(0, depth - 1);
				maxDepth = Math.Max(maxDepth, depth);
			}
			if (maxDepth > MaxNestedDivs)
				AddError(uri, ErrorType.HighNestedDivStructures, ErrorPriority.Low, maxDepth, MaxNestedDivs);

			List<string> links = new List<string>();
			// Anchor targets are kept with their repeats, so Finish can report the page's total
			// link count.
			pageLinks[uri.AbsoluteUri] = links;
			foreach (Match tag in TagRegex.Matches(html))
			{
				string name = tag.Groups[1].Value.ToLowerInvariant();
				// A link tag counts only when rel is exactly "stylesheet".
				if (name == "link" && (Attribute(tag.Value, "rel") ?? "").ToLowerInvariant() != "stylesheet")
					continue;
				Uri target = Resolve(uri, Attribute(tag.Value, name == "a" || name == "link" ? "href" : "src"));
				if (target == null)
					continue;
				if (name == "a")
				{
					links.Add(target.AbsoluteUri);
					Add(target);
					continue;
				}
				// A resource on another host is reported as external; the site's own style sheets
				// and scripts are queued once for the minification check, and its other embeds are
				// ignored.
				ErrorType type = name == "link" ? ErrorType.ExternalResourceCSS : name == "script" ? ErrorType.ExternalResourceJavaScript : ErrorType.ExternalResourceOther;
				if (!IsInternal(target))
					AddError(uri, type, ErrorPriority.Low, target.AbsoluteUri);
				else if (type != ErrorType.ExternalResourceOther && !resources.ContainsKey(target.AbsoluteUri))
				{
					resources[target.AbsoluteUri] = type == ErrorType.ExternalResourceCSS ? ErrorType.UnminifiedCSS : ErrorType.UnminifiedJavaScript;
					Add(target);
				}
			}
		}

		private static string Attribute(string tag, string name)
		{
			// The leading whitespace keeps "data-src" from matching "src"; the value may be
			// double-quoted, single-quoted or bare, and groups 2 to 4 hold these cases.
			Match m = Regex.Match(tag, @"\s" + name + @"\s*=\s*(""([^""]*)""|'([^']*)'|([^\s>]+))", RegexOptions.IgnoreCase);
			if (!m.Success)
				return null;
			return WebUtility.HtmlDecode(m.Groups[2].Success ? m.Groups[2].Value : m.Groups[3].Success ? m.Groups[3].Value : m.Groups[4].Value);
		}

		/// <summary>
		/// The http(s) address a link names, without its fragment; null for other links.
		/// </summary>
		private static Uri Resolve(Uri page, string href)
		{
			Uri target;
			if (href == null || !Uri.TryCreate(page, href.Trim(), out target) || (target.Scheme != Uri.UriSchemeHttp && target.Scheme != Uri.UriSchemeHttps))
				return null;
			// Removing the fragment makes page#a and page#b one address when Add checks for
			// duplicates.
			return new UriBuilder(target) { Fragment = "" }.Uri;
		}

		/// <summary>
		/// Records the broken links of each page (an address that answered an error or nothing), keeps
		/// what the scan found as the site's tuning errors and marks the scan complete.
		/// </summary>
		public void Finish()
		{
			foreach (KeyValuePair<string, List<string>> page in pageLinks)
			{
				// A link is broken when it was fetched with 0 or a code of 400 or more; addresses
				// still at -1, or never queued because of the query limit, do not count.
				List<string> broken = page.Value.FindAll(delegate(string link) { int code; return statusCodes.TryGetValue(link, out code) && (code == 0 || code >= 400); });
				broken = new List<string>(new HashSet<string>(broken));
				if (broken.Count > 0)
				{
					// The parameters are the distinct broken links, then the page's total links
					// with repeats, then each broken address.
					List<object> parameters = new List<object> { broken.Count, page.Value.Count };
					parameters.AddRange(broken);
					AddError(new Uri(page.Key), ErrorType.HighBrokenLinkFrequency, ErrorPriority.High, parameters.ToArray());
				}
			}
			// The errors are saved even if the scan was paused or stopped, but "Complete" is
			// written only while the status is still queued or scanning.
			SettingsController.SaveTuningErrors(SiteId, errors);
			SettingsController.SetTuningProgress(SiteId, "Complete", pages, externalPages);
		}
	}
}
