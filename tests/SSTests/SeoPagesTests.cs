/*
 * Exercises the SEO keyword and competitor evaluation pages over HTTP for site 81. The constructor
 * saves the site, its settings and an Admin user through WithConfig, then signs in on a
 * cookie-keeping client of its own. Each test writes SEO settings directly through
 * SettingsController and checks what the pages answer and save. AddKeywords and AddCompetitors are
 * the event-target fields that fire the pages' add buttons on a postback. Dispose deletes the SEO
 * settings and sites 81 and 83, so later tests in the WebServer collection start without them.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Http;
using System.Text;
using System.Threading.Tasks;
using RalveLia.Config;
using RalveLia.Config.ConfigFiles;
using RalveLia.Config.SEO;
using SStatSvc.Communication;
using Xunit;

namespace SSTests
{
    /// <summary>
    /// The SEO evaluation pages of a site on the statistics service of this process, which keeps the site's
    /// SEO settings; "seo" (site administrator of site 81) signed in.
    /// </summary>
    [Collection("WebServer")]
    public class SeoPagesTests : IDisposable
    {
        private const int SiteId = 81;
        private const string AddKeywords = "__EVENTTARGET=ctl00$MPH$btnAddKeywords", AddCompetitors = "__EVENTTARGET=ctl00$MPH$btnAddCompetitors";
        private readonly WebRootFixture _web;
        private readonly HttpClient _client;

        public SeoPagesTests(WebRootFixture web)
        {
            _web = web;
            _web.WithConfig(() =>
            {
                new ConfigSite { ID = SiteId, Name = "seo.example", ServerID = 1 }.Save();
                new ConfigSiteSettings { SiteID = SiteId, ServerID = 1 }.Save();
                new ConfigUser { SiteID = SiteId, UserName = "seo", Password = "pw", SecurityLevel = "Admin" }.Save();
            });
            // A separate handler and CookieContainer keep this sign-in out of the fixture client's
            // session; the three-minute timeout leaves room for slow page work.
            _client = new HttpClient(new HttpClientHandler { CookieContainer = new CookieContainer() }) { BaseAddress = web.Client.BaseAddress, Timeout = TimeSpan.FromMinutes(3) };
            // A constructor cannot await, so the sign-in blocks on Wait before any test runs.
            // txtSiteID names the site by its domain name.
            PostBack("Login.aspx", "txtSiteID=seo.example", "txtUsername=seo", "txtPassword=pw", "btnLogin=x").Wait();
        }

        private async Task<string> PostBack(string url, params string[] fields)
        {
            // Posts the fields through the shared postback helper and returns only the body text.
            return await (await WebUiStartTests.Site.PostBack(_client, url, fields)).Content.ReadAsStringAsync();
        }

        /// <summary>
        /// The site's one collection "Main" with the keyword "web logs" and the competitor "Rival".
        /// </summary>
        private static void SaveOneCollection(int maxCompetitors)
        {
            // Replaces all of the site's SEO settings. maxCompetitors is the limit the competitor
            // page checks, so passing 1 while Rival is already saved lets the test reach the limit
            // message.
            new SettingsController().SaveSeoSettings(SiteId, new ConfigSeoSettings
            {
                maxKeywords = 5,
                maxCompetitors = maxCompetitors,
                keywords = new[] { new SeoKeyword { id = 1, searchPhrase = "web logs" } },
                competitors = new[] { new SeoCompetitor { id = 2, name = "Rival", url = "http://rival.example/" } },
                collections = new[] { new SeoCollection { name = "Main", keywordIds = new[] { 1 }, competitorIds = new[] { 2 }, keywords = new[] { new SeoCollectionKeywordItem { keywordId = 1 } } } }
            });
        }

        [Fact]
        public async Task RetrievalFindsNothingAndCheckedSuggestionsGoToTheOnlyCollection()
        {
            // The service runs the related keyword search; it has no search engine to ask, so the retrieval
            // ends at once with no suggestion.
            HttpResponseMessage progress = await _client.PostAsync("Client/Popups/frmSeoKeywordRetrieval.aspx/GetProgress", new StringContent("{\"data\":\"" + SiteId + "\"}", Encoding.UTF8, "application/json"));
            Assert.Contains("\"d\":-1", await progress.Content.ReadAsStringAsync());
            string counts = "Client/frmSeoKeywordEvaluation.aspx/GetSearchCounts";
            // The search counts service answers with success for the signed-in site 81.
            Assert.True((await _client.PostAsync(counts, new StringContent("{\"siteId\":" + SiteId + "}", Encoding.UTF8, "application/json"))).IsSuccessStatusCode);
            _web.WithConfig(() => new ConfigSite { ID = 83, Name = "other.example", ServerID = 1 }.Save());
            // Site 83 is saved just before this call; the request naming it must fail, which shows
            // the service refuses a site other than the one signed in.
            Assert.False((await _client.PostAsync(counts, new StringContent("{\"siteId\":83}", Encoding.UTF8, "application/json"))).IsSuccessStatusCode);

            SaveOneCollection(5);
            string keywords = await _client.GetStringAsync("Client/frmSeoKeywordEvaluation.aspx");
            Assert.Contains("ctl00_MPH_grdKeywords", keywords);
            // With a collection saved, the keyword grid renders, but the action buttons block
            // stays out of the page.
            Assert.DoesNotContain("ctl00_MPH_actionButtons", keywords);

            // The reply carries the bracketed name of the success message, so the check does not
            // depend on the message's wording.
            Assert.Contains("[Client.frmSeoKeywordEvaluation_KeywordsAdded]", await PostBack("Client/frmSeoKeywordEvaluation.aspx", AddKeywords, "grdKeywords_Checked=1"));
            Assert.Contains("[Client.frmSeoCompetitorEvaluation_CompetitorsAdded]", await PostBack("Client/frmSeoCompetitorEvaluation.aspx", AddCompetitors, "grdCompetitors_Checked=1"));
            // Single proves the competitor add went into the one existing collection rather than a
            // new one; its ids stay [2].
            SeoCollection saved = new SettingsController().GetSeoSettings(SiteId).collections.Single();
            Assert.Equal("Main", saved.name);
            Assert.Equal(new[] { 2 }, saved.competitorIds);
        }

        [Fact]
        public async Task AddingIsRefusedWithoutACollectionOrOverTheCompetitorLimit()
        {
            // With the settings deleted there is no collection, so both add postbacks must answer
            // with their NoCollections messages.
            new SettingsController().DeleteSeoSettings(SiteId);
            Assert.Contains("[Client.frmSeoKeywordEvaluation_AddFailure_NoCollections]", await PostBack("Client/frmSeoKeywordEvaluation.aspx", AddKeywords, "grdKeywords_Checked=1"));
            Assert.Contains("[Client.frmSeoCompetitorEvaluation_AddFailure_NoCollections]", await PostBack("Client/frmSeoCompetitorEvaluation.aspx", AddCompetitors, "grdCompetitors_Checked=1"));

            SaveOneCollection(1);
            // Rival already fills the limit of one, so adding the checked competitor is refused
            // with the limit text.
            Assert.Contains("competitors are allowed", await PostBack("Client/frmSeoCompetitorEvaluation.aspx", AddCompetitors, "grdCompetitors_Checked=1"));
        }

        public void Dispose()
        {
            // Runs after each test, because xunit builds a new instance for every test.
            new SettingsController().DeleteSeoSettings(SiteId);
            _web.WithConfig(() => { ConfigSite.Delete(SiteId); ConfigSite.Delete(83); });
        }
    }
}
