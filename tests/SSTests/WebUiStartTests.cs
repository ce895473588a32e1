/*
 * Tests that the web UI, served by SeldeLin from a temporary copy of the site files, handles
 * first-run setup, sign-in, sign-out, password reset and unknown pages. Site copies the files,
 * lets each test seed the config folder, starts the server on a free loopback port and hands out
 * an HttpClient that keeps cookies, so a sign-in lasts across requests. PostBack and PostFrom
 * rebuild a WebForms postback from a page's HTML: they copy its hidden inputs and resolve short
 * field names against the page's name attributes. Dispose stops the server and then deletes the
 * copy.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Http;
using System.Text.RegularExpressions;
using System.Threading.Tasks;
using RalveLia.Config;
using SeldeLin;
using Xunit;

namespace SSTests
{
    /// <summary>
    /// The C# web UI's start, sign-in and shell, served by SeldeLin from a copy of 011_SSWeb/src.
    /// </summary>
    [Collection("WebServer")]
    public class WebUiStartTests
    {
        /// <summary>
        /// A copy of 011_SSWeb/src served by SeldeLin on a free port, with a client that keeps its cookies
        /// (also the base of ClientPagesTests' ClientSite).
        /// </summary>
        public class Site : IDisposable
        {
            /// <summary>
            /// The GUID in "N" format (32 hex digits, no hyphens) gives each Site its own folder,
            /// so copies never share files.
            /// </summary>
            public readonly string Root = Path.Combine(Path.GetTempPath(), "ssweb-" + Guid.NewGuid().ToString("N"));
            private readonly WebServer _server;
            public readonly HttpClient Client;

            public Site(Action<string> prepare)
            {
                // The loop climbs from the test binary folder until a parent holds 011_SSWeb/src.
                // If it reaches the root without a match, GetDirectoryName returns null and
                // Path.Combine throws.
                string src = AppDomain.CurrentDomain.BaseDirectory;
                while (!Directory.Exists(Path.Combine(src, "011_SSWeb", "src")))
                    src = Path.GetDirectoryName(src);
                src = Path.Combine(src, "011_SSWeb", "src");
                foreach (string file in Directory.GetFiles(src, "*", SearchOption.AllDirectories))
                {
                    // The path relative to src, with +1 skipping the separator. For example, src
                    // "C:\w\src" and file "C:\w\src\Admin\a.aspx" give "Admin\a.aspx".
                    string rel = file.Substring(src.Length + 1);
                    // The obj folder and .cs and .vb sources are skipped. Everything else is
                    // copied.
                    if (rel.StartsWith("obj" + Path.DirectorySeparatorChar) || rel.EndsWith(".cs") || rel.EndsWith(".vb"))
                        continue;
                    // File.Copy does not create folders, so each file's parent folder is made
                    // first.
                    Directory.CreateDirectory(Path.GetDirectoryName(Path.Combine(Root, rel)));
                    File.Copy(file, Path.Combine(Root, rel));
                }
                // The prepare callback runs after the copy and before the server starts, so the
                // server sees the seeded config when it begins serving.
                prepare(Path.Combine(Root, "App_Data", "Config"));
                int port = EvbeDexEventsFtpTests.FreePort();
                _server = new WebServer(new AppSettingsData { ApplicationPath = Root, BoundIpAddress = "127.0.0.1", BoundPort = port });
                _server.Start();
                // The CookieContainer keeps the session and sign-in cookies between calls.
                // Redirects are followed by default, so RequestMessage.RequestUri gives the final
                // page.
                Client = new HttpClient(new HttpClientHandler { CookieContainer = new CookieContainer() }) { BaseAddress = new Uri("http://127.0.0.1:" + port + "/"), Timeout = TimeSpan.FromMinutes(3) };
            }

            public Task<HttpResponseMessage> PostBack(string url, params string[] fields) => PostBack(Client, url, fields);

            public async Task<string> PostBackText(string url, params string[] fields) => await (await PostBack(Client, url, fields)).Content.ReadAsStringAsync();

            /// <summary>
            /// Posts the page's form back with the given fields (matched by the end of their names).
            /// </summary>
            public static async Task<HttpResponseMessage> PostBack(HttpClient client, string url, params string[] fields)
            {
                // This makes two requests: a GET for the current form state, then the POST built
                // from it.
                return await PostFrom(client, url, await client.GetStringAsync(url), fields);
            }

            /// <summary>
            /// Posts the form of a page already shown back with the given fields.
            /// </summary>
            public static Task<HttpResponseMessage> PostFrom(HttpClient client, string url, string page, params string[] fields)
            {
                Dictionary<string, string> form = new Dictionary<string, string>();
                // Only hidden inputs whose attributes appear in the order type, name, id, value
                // match. Their values are HTML-decoded because the page encodes them.
                foreach (Match m in Regex.Matches(page, "<input type=\"hidden\" name=\"([^\"]+)\" id=\"[^\"]*\" value=\"([^\"]*)\""))
                    form[m.Groups[1].Value] = WebUtility.HtmlDecode(m.Groups[2].Value);
                // Every name attribute in the page, in document order. It maps a short name such
                // as txtUsername to the full control name that ends with it.
                List<string> names = Regex.Matches(page, "name=\"([^\"]+)\"").Cast<Match>().Select(m => m.Groups[1].Value).ToList();
                foreach (string field in fields)
                {
                    // The split is at the first '=' only, so a value may itself contain '='. A
                    // field with no '=' leaves kv with one element, and kv[1] throws.
                    string[] kv = field.Split(new[] { '=' }, 2);
                    // The first page name that ends with the key wins; if none ends with it, the
                    // key is used as is. Given fields overwrite hidden values of the same name, as
                    // __EVENTTARGET does.
                    form[names.FirstOrDefault(n => n.EndsWith(kv[0])) ?? kv[0]] = kv[1];
                }
                return client.PostAsync(url, new FormUrlEncodedContent(form));
            }

            public virtual void Dispose()
            {
                // The server is stopped before the folder is deleted, so no served file is still
                // in use.
                _server.Stop();
                Directory.Delete(Root, true);
            }
        }

        [Fact]
        public async Task FirstRunConfiguresAdminWhoSignsInToShellAndOut()
        {
            // Nothing is seeded, so the site starts in its first-run state.
            using (Site site = new Site(config => { }))
            {
                HttpResponseMessage start = await site.Client.GetAsync("Default.aspx");
                Assert.EndsWith("/GettingStarted.htm", start.RequestMessage.RequestUri.AbsolutePath);
                Assert.Contains("GettingStartedHandler.aspx", await start.Content.ReadAsStringAsync());

                Dictionary<string, string> admin = new Dictionary<string, string> { { "admin", "root" }, { "password", "secret" }, { "confirm", "other" } };
                // Password and confirm differ, so setup is refused and the handler redirects with
                // error=true.
                HttpResponseMessage refused = await site.Client.PostAsync("Admin/GettingStarted/GettingStartedHandler.aspx", new FormUrlEncodedContent(admin));
                Assert.Equal("?error=true", refused.RequestMessage.RequestUri.Query);
                admin["confirm"] = "secret";
                HttpResponseMessage done = await site.Client.PostAsync("Admin/GettingStarted/GettingStartedHandler.aspx", new FormUrlEncodedContent(admin));
                Assert.EndsWith("/Login.aspx", done.RequestMessage.RequestUri.AbsolutePath);

                // Once set up, the first-run form changes nothing.
                admin["password"] = admin["confirm"] = "taken";
                // This later post tries to set "taken". The failed sign-in with "taken" below
                // shows it was ignored.
                await site.Client.PostAsync("Admin/GettingStarted/GettingStartedHandler.aspx", new FormUrlEncodedContent(admin));

                // Including btnLogin in the fields makes the postback raise that button's click.
                HttpResponseMessage wrong = await site.PostBack("Login.aspx", "txtUsername=root", "txtPassword=taken", "btnLogin=x");
                Assert.EndsWith("/Login.aspx", wrong.RequestMessage.RequestUri.AbsolutePath);
                Assert.Contains("[Login_LoginFailed]", await wrong.Content.ReadAsStringAsync());

                HttpResponseMessage shell = await site.PostBack("Login.aspx", "txtUsername=root", "txtPassword=secret", "btnLogin=x");
                string html = await shell.Content.ReadAsStringAsync();
                Assert.EndsWith("/Default.aspx", shell.RequestMessage.RequestUri.AbsolutePath);
                // After sign-in, the shell frame opens the sites preview for the administrator.
                Assert.Matches("<iframe id=\"ctl00_ContentFrame\"[^>]* src=\"/Admin/frmEmptyPreviewOuter.aspx\\?type=sites\"", html);
                Assert.Contains("[@SystemAdministrator]", html);

                HttpResponseMessage signedOut = await site.Client.GetAsync("Logout.aspx");
                Assert.EndsWith("/Login.aspx", signedOut.RequestMessage.RequestUri.AbsolutePath);
                // Once signed out, Default.aspx sends the client back to Login.aspx.
                Assert.EndsWith("/Login.aspx", (await site.Client.GetAsync("Default.aspx")).RequestMessage.RequestUri.AbsolutePath);
            }
        }

        [Fact]
        public async Task SiteUserSignsInResetsForgottenPasswordAndUnknownPageIs404()
        {
            using (Site site = new Site(config =>
            {
                // AppConfigFile is static, so it is pointed at the copy's config folder before
                // seeding. The finally block clears it again.
                AppConfigFile.ConfigPath = config;
                ConfigSettings settings = AppConfigFile.Settings;
                settings.WelcomeWizardProgress = 3;
                // The changed settings are written back through the Settings property.
                AppConfigFile.Settings = settings;
                new ConfigSite { ID = 1, Name = "example.com" }.Save();
                new ConfigSiteSettings { SiteID = 1 }.Save();
                // The guid g1 stored here is the resetguid the reset link uses below.
                new ConfigUser { SiteID = 1, UserName = "ann", Password = "pw", EmailForPasswordRecovery = "ann@example.com", PasswordRecoveryGuid = "g1" }.Save();
            }))
            {
                try
                {
                    // An unknown site name is refused before the user name is checked.
                    HttpResponseMessage unknownSite = await site.PostBack("Login.aspx", "txtSiteID=example.org", "txtUsername=ann", "txtPassword=pw", "btnLogin=x");
                    Assert.Contains("[Login_ErrorInvalidSiteID]", await unknownSite.Content.ReadAsStringAsync());

                    HttpResponseMessage shell = await site.PostBack("Login.aspx", "txtSiteID=example.com", "txtUsername=ann", "txtPassword=pw", "btnLogin=x");
                    string html = await shell.Content.ReadAsStringAsync();
                    Assert.Contains("src=\"/Client/frmViewReports.aspx?", html);
                    Assert.Contains("ann (example.com)", html);
                    // Admin pages are for the system administrator only.
                    Assert.EndsWith("/Login.aspx", (await site.Client.GetAsync("Admin/GettingStarted/frmGettingStarted.aspx")).RequestMessage.RequestUri.AbsolutePath);
                    await site.Client.GetAsync("Logout.aspx");

                    // The request needs the captcha the page shows; a wrong one is refused.
                    HttpResponseMessage request = await site.PostBack("frmForgotPassword.aspx", "txtSiteID_SettingText=example.com", "txtEmailAddress_SettingText=ann@example.com", "txtCaptcha=wrong", "__EVENTTARGET=ctl00$BPH$btnNext");
                    Assert.Contains("[@CaptchaTextError]", await request.Content.ReadAsStringAsync());

                    // The link the request mails sets the new password.
                    await site.PostBack("frmForgotPassword2.aspx?siteid=1&resetguid=g1", "txtNewPassword_SettingText=new", "txtNewPasswordConfirmed_SettingText=new", "__EVENTTARGET=ctl00$BPH$btnNext");
                    // The new password is read straight from the config store, not through the UI.
                    Assert.Equal("new", ConfigUser.GetOne(1, "ann").Password);
                    // After one reset the same link leads back to frmForgotPassword.aspx, so it
                    // cannot be used twice.
                    Assert.EndsWith("/frmForgotPassword.aspx", (await site.Client.GetAsync("frmForgotPassword2.aspx?siteid=1&resetguid=g1")).RequestMessage.RequestUri.AbsolutePath);
                    // Here the site is given by its ID, 1, rather than its name.
                    HttpResponseMessage again = await site.PostBack("Login.aspx", "txtSiteID=1", "txtUsername=ann", "txtPassword=new", "btnLogin=x");
                    Assert.EndsWith("/Default.aspx", again.RequestMessage.RequestUri.AbsolutePath);

                    HttpResponseMessage missing = await site.Client.GetAsync("no-such-page.aspx");
                    // An unknown page returns status 404 and the error page body.
                    Assert.Equal(HttpStatusCode.NotFound, missing.StatusCode);
                    Assert.Contains("[frmError_404]", await missing.Content.ReadAsStringAsync());
                }
                finally
                {
                    // ConfigPath is cleared so later tests do not use the folder this Site
                    // deletes.
                    AppConfigFile.ConfigPath = null;
                }
            }
        }
    }
}
