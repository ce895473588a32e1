/*
 * Produces the HTML body of a printable report for the current user. The five report request types
 * are fetched from the service by request GUID and written by ReportRenderer. Any other type uses
 * the caller-set requestor to build a table of SEO keyword or competitor suggestions from session
 * data through ReportWriter. The user and site are loaded lazily and kept for the life of the
 * object. The caller sets requestor and siteSeoSettings after construction and then calls
 * GetReportHtml.
 */
using System;
using System.Web;
using System.Web.UI;
using System.Web.UI.WebControls.WebParts;
using RalveLia.Config;
using RalveLia.Config.Remoting.Interfaces; using RalveLia.Config.Remoting.POCO;
using Telerik.Web.UI;
using EvbeDex.Common;
using EvbeDex.HyperControls;
using EvbeDex.Common.Licensing;
using EvbeDex.Web.Controls;
using SSWeb.HelperClasses.Seo;
using SSWeb.HelperClasses.TableRendering;
using SSWeb.HelperClasses.Utility;

namespace SSWeb.HelperClasses
{
	public class PrintReportHelper
	{
		ReportRequestInfo reportRequestData;
		public ReportRenderer renderer;
		public Authentication activeAccount;
		private Page thisPage;
		public ConfigSeoSettings siteSeoSettings;

		private ConfigUser _currentUser;
		private ConfigSite _currentSite;

        public string Question = "";
        public string requestor = "";

		public PrintReportHelper(Authentication activeAccount, ReportRequestInfo reportRequestData, Page ThisPage)
		{
			thisPage = ThisPage;
			// Building the renderer reads CurrentUser and CurrentSite, so both are loaded here,
			// before activeAccount and the request data are assigned.
			renderer = new ReportRenderer(thisPage, CurrentUser, CurrentSite);
			this.activeAccount = activeAccount;
			this.reportRequestData = reportRequestData;
		}

		/// <summary>
		/// Standard charts and Web delivery are forced on every call, so any earlier renderer
		/// settings are overwritten.
		/// </summary>
		public string GetReportHtml()
		{
			renderer.forceStandardCharts = true;
			renderer.DeliveryFormat = ReportDeliveryFormat.Web;
			return RenderReportContents();
		}

		private string RenderReportContents()
		{
			// Only these five types produce a report body. Any other type falls through to the
			// requestor-based bodies.
			switch (reportRequestData.type)
			{
				case ReportTypes.ReportItem:
				case ReportTypes.Favorite:
				case ReportTypes.Custom:
				case ReportTypes.Standard:
				case ReportTypes.Interactive:
					return GetReportBody();
				default:
					return GetNonReportBody();
			}
		}

		private string GetNonReportBody()
		{
			// The requestor is lower-cased, so "SeoKeywordSuggestions" also matches. An unknown or
			// empty requestor yields an empty string.
			switch (requestor.ToLowerInvariant())
			{
				case "seokeywordsuggestions":
					return GetSeoKeywordSuggestionsBody();
				case "seocompetitorsuggestions":
					return GetSeoCompetitorSuggestionsBody();
				default:
					return string.Empty;
			}
		}



		private string GetSeoCompetitorSuggestionsBody()
		{
			string strHtml = ResourceManager.GetGlobalResourceString("@ReportItem_SeoSuggestedCompetitors");
			string[] headers = new string[3] { ResourceManager.GetGlobalResourceString("@SuggestedCompetitor"), ResourceManager.GetGlobalResourceString("@Url"), ResourceManager.GetGlobalResourceString("@Score") };

			
			// The name and URL columns are HTML-encoded. The numeric score column is written
			// unencoded.
			ReportColumnSettings[] columnSettings = new ReportColumnSettings[] 
			{
				new ReportColumnSettings { horizontalAlignment = ReportColumnHorizontalAlignment.Left, htmlEncode = true },
				new ReportColumnSettings { horizontalAlignment = ReportColumnHorizontalAlignment.Left, htmlEncode = true },
				new ReportColumnSettings { horizontalAlignment = ReportColumnHorizontalAlignment.Center, htmlEncode = false },
			};

			ReportWriter sb = new ReportWriter(strHtml, headers, columnSettings);

			var sessionData = SeoHelper.GetSeoSuggestedCompetitorSessionData();
			// The sort uses siteSeoSettings, which the caller must set beforehand.
			sessionData = SeoHelper.SortSuggestedCompetitors(sessionData, siteSeoSettings);
			foreach (var item in sessionData)
			{
				// Each row is sized from the headers, so the writer gets exactly one cell per
				// column.
				string[] arrRow = new string[headers.Length];
				arrRow[0] = item.Name;
				arrRow[1] = item.Url;
				arrRow[2] = item.Score.ToString();
				sb.AddRow(arrRow);
			}

			return sb.GetHtml();
		}

		private string GetSeoKeywordSuggestionsBody()
		{
			string strHtml = ResourceManager.GetGlobalResourceString("@ReportItem_SeoSuggestedKeywords");

			string[] headers = new string[3] { ResourceManager.GetGlobalResourceString("@SuggestedKeyword"), ResourceManager.GetGlobalResourceString("@Keyword"), ResourceManager.GetGlobalResourceString("@SearchCount") };

			ReportColumnSettings[] columnSettings = new ReportColumnSettings[] { 
																new ReportColumnSettings { horizontalAlignment = ReportColumnHorizontalAlignment.Left, htmlEncode = true },
																new ReportColumnSettings { horizontalAlignment = ReportColumnHorizontalAlignment.Center, htmlEncode = true },
																new ReportColumnSettings { horizontalAlignment = ReportColumnHorizontalAlignment.Center, htmlEncode = false },
															};

			ReportWriter sb = new ReportWriter(strHtml, headers, columnSettings);

			var sessionData = SeoHelper.GetSeoSuggestedKeywordSessionData();
			sessionData = SeoHelper.SortSuggestedKeywords(sessionData, siteSeoSettings);
			foreach (var item in sessionData)
			{
				string[] arrRow = new string[headers.Length];
				arrRow[0] = item.Keyword;
				// The second column takes IsKeywordText, the third the preformatted search count.
				arrRow[1] = item.IsKeywordText;
				arrRow[2] = item.SearchCountText;
				sb.AddRow(arrRow);
			}
	
			return sb.GetHtml();
		}

		private ConfigUser CurrentUser
		{
			get
			{
				if (_currentUser == null)
				{
					// The user is cached after the first read. A null result is fetched again on
					// the next access.
					_currentUser = Global.CurrentUser;
				}
				return _currentUser;
			}
		}

		protected ConfigSite CurrentSite
		{
			get
			{
				if (_currentSite == null)
				{
					// The site is looked up by the current user's SiteID, which loads the user
					// first if needed.
					_currentSite = ConfigSite.GetOne(CurrentUser.SiteID);
				}
				return _currentSite;
			}
		}

        private string GetReportBody()
        {
            // Report output is flagged for the email report log before the results are written.
            renderer.SaveToEmailReportLog = true;
            var sbHTML = new System.Text.StringBuilder();
            // Results are fetched by the user's site and the request GUID, then written into the
            // builder.
            var results = ServiceCommunication.GetReportRequestResults(CurrentUser.SiteID, reportRequestData.requestGuid);
            renderer.WriteReportResults(sbHTML, results, reportRequestData);
            return sbHTML.ToString();
        }
	}
}
