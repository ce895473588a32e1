/*
 * Tests a small self-hosted web server and the settings it starts from. The serving test writes an
 * ASP.NET page and a text file into a fresh temporary folder and starts a WebServer there on a
 * loopback port. It then fetches the file and the page, and posts back with the page's hidden
 * fields and the cookie from the first request; it stops the server and deletes the folder even
 * when an assertion fails. The settings tests work on the Settings.json that AppSettings.MapPath
 * resolves and delete it when they finish.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Net;
using System.Net.Http;
using System.Text.RegularExpressions;
using System.Threading.Tasks;
using SeldeLin;
using Xunit;

namespace SSTests
{
    public class SeldeLinTests
    {
        /// <summary>
        /// On the first GET the page sets the who cookie. On the Send postback it flushes before
        /// filling the label, so the reply must still carry the name and the returned cookie and
        /// end with the form's closing tag.
        /// </summary>
        private const string PostBackPage = @"<%@ Page Language=""C#"" %>
<script runat=""server"">
void Page_Load(object sender, EventArgs e) { if (!IsPostBack) Response.Cookies.Add(new HttpCookie(""who"", ""cookie-value"")); }
void Send_Click(object sender, EventArgs e) { Response.Flush(); Result.Text = ""Hello "" + Name.Text + "" "" + Request.Cookies[""who""].Value; }
</script>
<form runat=""server""><asp:TextBox id=""Name"" runat=""server""/><asp:Button id=""Send"" runat=""server"" Text=""Send"" OnClick=""Send_Click""/><asp:Label id=""Result"" runat=""server""/></form>";

        [Fact]
        public async Task ServesPagePostBackCookieAndStaticFile()
        {
            // A folder named by a new GUID, so no other run's files mix with this one's.
            string root = Path.Combine(Path.GetTempPath(), "seldelin-" + Guid.NewGuid().ToString("N"));
            Directory.CreateDirectory(root);
            File.WriteAllText(Path.Combine(root, "Default.aspx"), PostBackPage);
            File.WriteAllText(Path.Combine(root, "hello.txt"), "static file");
            // The port comes from a helper in another test class, not from a fixed number.
            int port = EvbeDexEventsFtpTests.FreePort();

            WebServer server = new WebServer(new AppSettingsData { ApplicationPath = root, BoundIpAddress = "127.0.0.1", BoundPort = port });
            server.Start();
            try
            {
                // The CookieContainer sends the who cookie from the page's GET back with the POST;
                // without it the reply would lack cookie-value.
                HttpClient client = new HttpClient(new HttpClientHandler { CookieContainer = new CookieContainer() }) { BaseAddress = new Uri("http://127.0.0.1:" + port + "/") };
                Assert.Equal("static file", await client.GetStringAsync("hello.txt"));

                string page = await client.GetStringAsync("Default.aspx");
                // Send=Send names the button in the form, which is how the server knows to raise
                // Send_Click; Name fills the text box.
                Dictionary<string, string> form = new Dictionary<string, string> { { "Name", "Ann" }, { "Send", "Send" } };
                // Collects the hidden WebForms fields whose names begin with two underscores (such
                // as __VIEWSTATE) from the rendered page. The pattern expects name, then id, then
                // value in each tag.
                foreach (Match m in Regex.Matches(page, "name=\"(__\\w+)\" id=\"\\w+\" value=\"([^\"]*)\""))
                {
                    // Values are rendered attribute-encoded, so they are decoded here and
                    // FormUrlEncodedContent encodes them again for the POST.
                    form[m.Groups[1].Value] = WebUtility.HtmlDecode(m.Groups[2].Value);
                }
                HttpResponseMessage posted = await client.PostAsync("Default.aspx", new FormUrlEncodedContent(form));
                string answer = await posted.Content.ReadAsStringAsync();
                Assert.Contains("Hello Ann cookie-value", answer);
                // A page that flushes early is sent whole, without chunk lengths in its body.
                Assert.EndsWith("</form>", answer);
            }
            finally
            {
                server.Stop();
                Directory.Delete(root, true);
            }
        }

        [Fact]
        public void SettingsFallBackToDefaults()
        {
            // xunit runs a shadow copy of SeldeLin.exe, away from its Settings_Default.json.
            string defaults = AppSettings.MapPath("Settings_Default.json");
            // Copies Settings_Default.json from the test's base directory into the folder MapPath
            // uses, only if it is not already there.
            if (!File.Exists(defaults)) File.Copy(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Settings_Default.json"), defaults);
            string settingsFile = AppSettings.MapPath("Settings.json");
            // With no Settings.json, Load starts from the defaults, and the next assertion shows
            // that it writes the file.
            File.Delete(settingsFile);
            AppSettings settings = new AppSettings();
            settings.Load();
            Assert.True(File.Exists(settingsFile));
            Assert.Equal(Path.GetFullPath(AppSettings.MapPath("../../../011_SSWeb/src")), settings.Data.ApplicationPath);

            // A file that is not valid JSON: Load must reset BoundPort from 1 back to 9999 and
            // leave the broken text in the file.
            File.WriteAllText(settingsFile, "{ broken");
            settings.Data.BoundPort = 1;
            settings.Load();
            Assert.Equal(9999, settings.Data.BoundPort);
            Assert.Equal("{ broken", File.ReadAllText(settingsFile));

            // The built-in default "..\\MRS" is written with '\'.
            Assert.Equal(Path.GetFullPath(AppSettings.MapPath("../MRS")), new AppSettingsData().ApplicationPath);
            // Removed so the round-trip test does not read what this test left.
            File.Delete(settingsFile);
        }

        [Fact]
        public void SettingsSaveAndLoadRoundTrip()
        {
            var settings = new AppSettings();
            settings.Data.BoundPort = 18080;
            // Saved as "app" but read back as "/app/", so saving or loading adds the leading and
            // trailing slashes.
            settings.Data.VirtualPath = "app";
            // Save writes Settings.json, which the new instance below reads.
            settings.Save();

            var loaded = new AppSettings();
            loaded.Load();
            Assert.Equal(18080, loaded.Data.BoundPort);
            Assert.Equal("/app/", loaded.Data.VirtualPath);
            File.Delete(AppSettings.MapPath("Settings.json"));
        }
    }
}
