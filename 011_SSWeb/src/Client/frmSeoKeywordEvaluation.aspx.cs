/*
 * Shows suggested SEO keywords held in session in a sortable, checkable grid and lets the user add
 * the checked ones to a keyword collection. The sort string lives in session, and each click or
 * sort handler rebuilds the grid through GenerateGrid. When any keyword still has a search count
 * of -1, a startup script calling BeginGetSearchCounts is registered, and the static
 * GetSearchCounts page method reports progress. Adding keywords resolves a target collection,
 * checks the keyword limit, merges the collection's existing keywords with the new phrases and
 * sends the whole set to ServiceCommunication.SetSeoCollection.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Web.Script.Serialization;
using System.Web.Services;
using System.Web.UI;
using System.Web.UI.HtmlControls;
using System.Web.UI.WebControls;
using SSWeb.HelperClasses;
using SSWeb.HelperClasses.Seo;
using RalveLia.Config;
using EvbeDex.HyperControls;
using EvbeDex.MasterPages.V5;
using EvbeDex.Web.Controls;
using EvbeDex.Common.Utilities;

namespace SSWeb.Client
{
	public class frmSeoKeywordEvaluation : CustomPage
	{
		protected ButtonBarIcon btnRetrieveKeywords;
		protected UpdatePanel UpdatePanel2;
		protected HtmlGenericControl actionButtons;
		protected ButtonBarIcon btnAddKeywords;
		protected ButtonBarIcon btnEmail;
		protected ButtonBarIcon btnExport;
		protected ButtonBarIcon btnPrint;
		protected TextBox txtCollectionGuid;
		protected HyperContextMenu ctxKeywords;
		protected UpdatePanel UpdatePanel1;
		protected SuperHyperGrid grdKeywords;
		protected Button btnRefreshGridDummy;

		/// <summary>
		/// Loaded from session data on first use, then reused for the rest of this request.
		/// </summary>
		private SeoSuggestedKeywordSessionItem[] _suggestedKeywords;
		private SeoSuggestedKeywordSessionItem[] SuggestedKeywords
		{
			get
			{
				if (_suggestedKeywords == null)
				{
					_suggestedKeywords = SeoHelper.GetSeoSuggestedKeywordSessionData();
				}
				return _suggestedKeywords;
			}
		}

		/// <summary>
		/// Similar to GridSortString for SessionData, but since this is a one-time report, 
		/// it's not kept in SL Session and the keys are much simpler.
		/// Allows this client report to retain the sort through the current session.
		/// </summary>
		private string SortString
		{
			// The key is fixed rather than per report, and "keyword asc" is used until a grid sort
			// stores something else.
			get { return Session["SeoKeywordSortString"] as string ?? "keyword asc"; }
			set { Session["SeoKeywordSortString"] = value; }
		}

		public string RefreshGridPostBackScript
		{
			// Gives client script a postback on the hidden dummy button, so an action taken in a
			// popup can make the server rebuild the grid.
			get { return ClientScript.GetPostBackEventReference(btnRefreshGridDummy, ""); }
		}

		public string AddKeywordsPostBackScript
		{
			get { return ClientScript.GetPostBackEventReference(btnAddKeywords, ""); }
		}

		/// <summary>
		/// Handlers are attached before base.OnInit so that Page_Load is already subscribed when
		/// the Load event is raised.
		/// </summary>
		protected override void OnInit(EventArgs e)
		{
			grdKeywords.SortChanged += new HyperGrid.SortChangedEventHandler(grdKeywords_SortChanged);

			btnAddKeywords.Click += btnAddKeywords_Click;
			btnRefreshGridDummy.Click += btnRefreshGridDummy_Click;

			Load += Page_Load;

			base.OnInit(e);
		}

		protected void Page_Load(Object sender, EventArgs e)
		{
			// Runs on every request, postbacks included, so the context menu is always attached to
			// the grid.
			ctxKeywords.CreateHyperMenu(grdKeywords, null, new object[] { btnAddKeywords });
			
			((Inner)Master).EnablePageMethods();
			
			// On postbacks the grid is rebuilt by whichever handler runs, not here.
			if (!IsPostBack)
			{
				// reset
				Session["ClientReportRequestInfo"] = null;
				GenerateGrid();
			}
		}

		private void btnAddKeywords_Click(object sender, EventArgs e)
		{
			// With nothing checked, the grid is rebuilt and no message is set.
			if (grdKeywords.CheckedRows.Count == 0)
			{
				GenerateGrid();
				return;
			}

			string collectionGuid = txtCollectionGuid.Text.Trim();

			// get and validate collection selection
			SeoCollection selectedCollection = null;

			// If the GUID matches no collection, selectedCollection stays null, so nothing is
			// added and no error is shown.
			if (collectionGuid.HasValue())
			{
				// get selected collection 
				SeoCollection[] tmpCollection = SiteSeoSettings.collections.Where(c => c.guid == collectionGuid).ToArray();
				if (tmpCollection.Length > 0)
				{
					selectedCollection = tmpCollection[0];
				}
			}
			else
			{
				// Without a GUID: zero collections gives a failure message, one is used directly,
				// and more than one opens the selection popup, adding nothing on this postback.
				int collectionCount = SiteSeoSettings.collections.Length;
				if (collectionCount == 0)
				{
					ResultFailure = Strings.Client.frmSeoKeywordEvaluation.AddFailure_NoCollections;
				}
				else if (collectionCount == 1)
				{
					// only have one, just use it
					selectedCollection = SiteSeoSettings.collections[0];
				}
				else
				{
					// show the selection popup
					ScriptManager.RegisterStartupScript(Page, GetType(), "CollectionSelectionPopup", "ShowSeoCollectionPopup();", true);
				}
			}

			if (selectedCollection != null)
			{
				string errorText = "";
				if (!TryAddSelectedKeywords(selectedCollection, out errorText))
				{
					ResultFailure = errorText;
				}
				else
				{
					ResultSuccess = Strings.Client.frmSeoKeywordEvaluation.KeywordsAdded;
				}
			}
			GenerateGrid();

		}

		private void btnRefreshGridDummy_Click(object sender, EventArgs e)
		{
			// used to refresh after a popup action occurs
			GenerateGrid();
		}

		private void grdKeywords_SortChanged(object sender, HyperGrid.SortChangedEventArgs args)
		{
			// Grid is the client to use the proper sort syntax, so this is rather generic.
			// Column defintions go further towards enforcing valid column sort keys.
			SortString = args.SortString;
			GenerateGrid();
		}

		private void GenerateGrid()
		{
			// Sorting runs on every rebuild, using the cached session items and the stored sort
			// string.
			SeoSuggestedKeywordSessionItem[] sortedKeywords = SeoHelper.SortSuggestedKeywords(SuggestedKeywords, SiteSeoSettings, SortString);
			actionButtons.Visible = (sortedKeywords.Length > 0);

			this.SetupHyperGrid(sortedKeywords);
			grdKeywords.QuickBind(sortedKeywords);

			// Start off async retrieval of any searchcounts not yet received
			SeoSuggestedKeywordSessionItem[] notRetrieved = sortedKeywords.Where(k => k.SearchCount == -1).ToArray();
			bool kFound = notRetrieved.Length > 0;

			//# BEGIN GET SEARCH COUNTS
			if (kFound)
			{
				var script = string.Format("BeginGetSearchCounts({0});", CurrentUser.SiteID);
				ScriptManager.RegisterStartupScript(Page, GetType(), "SearchCountRetrieval", script, true);
			}
			//# END GET SEARCH COUNTS
		}

		private void SetupHyperGrid(SeoSuggestedKeywordSessionItem[] keywords)
		{
			// The grid is fed locally: there is no session key, and every row sits on one page
			// (StartRow 0, TotalRows equal to the array length).
			grdKeywords.dirtyKey = "";
			grdKeywords.SessionKey = "";
			grdKeywords.WebService = "null";
			grdKeywords.WebServiceKey = "KeywordEval";
			grdKeywords.StartRow = 0;
			grdKeywords.TotalRows = keywords.Length;

			grdKeywords.SortDownImg = SkinImages + "Misc/down.gif";
			grdKeywords.SortUpImg = SkinImages + "Misc/up.gif";
			grdKeywords.SortString = SortString;
			grdKeywords.Columns.Clear();

			// The checkbox column is keyed on "id", and TryAddSelectedKeywords parses these
			// CheckedRows values as integers.
			grdKeywords.Columns.Add(new HGCheckBoxColumn("id"));

			HGDataColumn keywordColumn = new HGDataColumn("keyword", GlobalStrings.SuggestedKeyword);
			keywordColumn.EnableSorting("keyword asc", "keyword desc");
			grdKeywords.AddColumn(keywordColumn);

			HGDataColumn keywordAlreadyCtn = new HGDataColumn("iskeywordtext", GlobalStrings.Keyword);
			keywordAlreadyCtn.EnableSorting("iskeyword asc", "iskeyword desc");
			keywordAlreadyCtn.HorizontalAlign = HorizontalAlign.Center;
			grdKeywords.AddColumn(keywordAlreadyCtn);

			HGDataColumn totalContentCtn = new HGDataColumn("searchcounttext", GlobalStrings.SearchCount);
			totalContentCtn.EnableSorting("searchcount asc", "searchcount desc", "searchcount desc");
			totalContentCtn.HorizontalAlign = HorizontalAlign.Center;
			grdKeywords.AddColumn(totalContentCtn);
		}

		/// <summary>
		/// The result of GetSearchCounts, returned to client script through page methods.
		/// </summary>
		public class SearchCountData
		{
			public bool moreUpdatesPending = false;
			public SearchCountDataItem[] items = new SearchCountDataItem[0];
		}

		public class SearchCountDataItem
		{
			public int id = 0;
			public string searchCountText = "";

			public SearchCountDataItem(SeoSuggestedKeywordSessionItem keywordInfo)
			{
				this.id = keywordInfo.ID;
				this.searchCountText = keywordInfo.SearchCountText;
			}
		}

		/// <summary>
		/// returns search count data for keywords that have been retrieved or calculated so far
		/// is called frequently to check the status of search count retrieval
		/// </summary>
		/// <returns></returns>
		[WebMethod]
		public static SearchCountData GetSearchCounts(int siteId)
		{
			// Callers may only query the site of the active account; any other siteId gets a 403.
			if (siteId != Authentication.ActiveAccount.SiteID)
				throw new System.Web.HttpException(403, "Forbidden");
			SeoRelatedKeywordProcessingStatus relatedKeywordsResult = ServiceCommunication.GetSeoRelatedKeywordProcessingStatus(siteId);
			SeoSuggestedKeywordSessionItem[] updated = SeoHelper.UpdateSuggestedKeywordSearchCounts(relatedKeywordsResult);

			SearchCountData result = new SearchCountData();
			SearchCountDataItem[] dataItems = new SearchCountDataItem[updated.Length];
			// A single item still at -1 sets moreUpdatesPending. For example, 3 items with counts
			// 12, -1, 40 give three entries and a pending flag of true.
			for (int i = 0; i < updated.Length; i++)
			{
				if (updated[i].SearchCount == -1)
					result.moreUpdatesPending = true;
				dataItems[i] = new SearchCountDataItem(updated[i]);
			}

			result.items = dataItems;


			return result;
		}

		private bool TryAddSelectedKeywords(SeoCollection collection, out string errorText)
		{
			errorText = "";

			try
			{
				int kId = 0;
				var kIds = new List<int>();
				// Rows whose value is not an integer are skipped silently.
				foreach (string row in grdKeywords.CheckedRows)
				{
					if (int.TryParse(row, out kId))
						kIds.Add(kId);
				}

				// No parsable IDs counts as success without contacting the service.
				if (kIds.Count == 0) return true;

				// The limit is checked before any collection data is built.
				if (CheckKeywordCountExceeded(kIds.Count, out errorText))
					return false;

				// get existing keywords by kId
				var keywordDict = new Dictionary<int, int>(); // for enabled lookup
				// Maps keyword ID to 1 or 0 for its enabled flag in this collection; for a
				// repeated ID, the last entry wins.
				foreach (SeoCollectionKeywordItem k in collection.keywords)
				{
					keywordDict[k.keywordId] = k.enabled ? 1 : 0;
				}

				// Keeps only the site keywords already in the collection, so the saved set holds
				// the existing keywords plus the new phrases.
				SeoKeyword[] keywordsEnabled = SiteSeoSettings.keywords 
					.Where(k => keywordDict.ContainsKey(k.id))
					.ToArray();

				foreach (SeoKeyword k in keywordsEnabled)
				{
					if (keywordDict.ContainsKey(k.id))
						// enabled state depends on existing collection
						k.enabledForCollection = keywordDict[k.id] == 1;
				}

				var keywords = new List<SeoKeyword>(keywordsEnabled);

				// New phrases are added with volume 0 and are enabled for the collection.
				string[] newKeywords = SeoHelper.GetKeywords(kIds);
				foreach (string newKeyword in newKeywords)
				{
					keywords.Add(new SeoKeyword
						             {
							             searchPhrase = newKeyword,
							             volume = 0,
							             enabledForCollection = true
						             });
				}

				SeoCompetitor[] competitors = SiteSeoSettings.competitors
					.Where(c => collection.competitorIds.Contains(c.id))
					.ToArray();
				// Falls back to an empty competitor when no competitor has the collection's
				// siteId.
				SeoCompetitor site = new SeoCompetitor();
				var tmpSite = SiteSeoSettings.competitors.Where(c => c.id == collection.siteId).ToArray();
				if (tmpSite.Length > 0)
				{
					site = tmpSite[0];
				}

				// The complete keyword list is sent, so existing entries must be included or they
				// would not be part of what is saved.
				ServiceCommunication.SetSeoCollection(CurrentUser.SiteID, collection, site, keywords.ToArray(), competitors);
			}
			catch (Exception exc)
			{
				// Any exception turns into a false result, and the caller shows the message as
				// ResultFailure.
				errorText = exc.Message;
				return false;
			}

			return true;
		}

		private bool CheckKeywordCountExceeded(int numKeywordsToAdd, out string errorText)
		{
			int activeKeywords = GetActiveKeywordCount(); ;
			int maxCollectionKeywords = SiteSeoSettings.maxKeywords;
			// For example, a maximum of 50 with 45 active keywords and 8 to add gives 53 > 50, so
			// the error reports 50 and 5 remaining.
			if (activeKeywords + numKeywordsToAdd > maxCollectionKeywords)
			{
				errorText = string.Format(Strings.Client.frmSeoKeywordEvaluation.ErrorTooManyKeywordsToAdd, maxCollectionKeywords, maxCollectionKeywords - activeKeywords);
				return true;
			}

			errorText = "";
			return false;
		}

		private int GetActiveKeywordCount()
		{
			// This does not take into account the "EnableKeywordUseWithOtherCollections" setting, so depending on
			// that setting, this might not accurately represent actual keyword impact
			var keywordDictionary = new Dictionary<int, string>();
			// Counts distinct trimmed, lowercased phrases of enabled keywords used by any
			// collection. Collection IDs that are not enabled are ignored, and two IDs with the
			// same phrase count once.
			foreach (SeoKeyword k in SiteSeoSettings.EnabledKeywords)
			{
				keywordDictionary[k.id] = k.searchPhrase.Trim().ToLowerInvariant();
			}

			var collectionKeywordMap = new Dictionary<string, int>();
			foreach (SeoCollection c in SiteSeoSettings.collections)
			{
				foreach (int kId in c.keywordIds)
				{
					if (keywordDictionary.ContainsKey(kId))
						collectionKeywordMap[keywordDictionary[kId]] = 0; // don't care about the value
				}
			}

			// # of unique, enabled keywords in at least one collection
			return collectionKeywordMap.Count;
		}
	}

}
