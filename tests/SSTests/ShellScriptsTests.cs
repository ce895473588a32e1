using System.Linq;
using System.Net.Http;
using System.Text.RegularExpressions;
using Xunit;

namespace SSTests
{
    /// <summary>
    /// The shell's section navigator and the client scripts its page calls.
    /// </summary>
    [Collection("WebServer")]
    public class ShellScriptsTests
    {
        private readonly WebRootFixture _web;

        public ShellScriptsTests(WebRootFixture web)
        {
            _web = web;
        }

        [Fact]
        public void ShellIncludesTheScriptsItsHtmlCallsAndItsNavigatorOpensASection()
        {
            _web.SignIn("", "admin", "admin");
            try
            {
                string shell = System.Net.WebUtility.HtmlDecode(_web.Client.GetStringAsync("Default.aspx").Result);
                Assert.Contains("javascript:ShowSection('AdminSettings', '/Admin/frmLicenseManager.aspx');", shell);

                // Every function that a link or an event attribute of the page calls is defined by the page or a script it includes.
                string scripts = shell + string.Concat(Regex.Matches(shell, "<script[^>]* src=\"([^\"]+)\"").Cast<Match>()
                    .Select(m => _web.Client.GetStringAsync(m.Groups[1].Value.TrimStart('/')).Result));
                var called = Regex.Matches(shell, "(?:javascript:|\\bon\\w+=\")(?:return )?(?:parent\\.)?(?!void\\b)([A-Za-z_]\\w*)\\(", RegexOptions.IgnoreCase)
                    .Cast<Match>().Select(m => m.Groups[1].Value).Distinct().ToList();
                Assert.Contains("ShowSection", called);
                Assert.Contains("OpenNewMessage", called);
                Assert.Empty(called.Where(name => !Regex.IsMatch(scripts, "function " + name + "\\s*\\(|\\b" + name + "\\s*=\\s*function")));

                // A section that the navigator opened shows its panel on the shell's postback.
                string settings = System.Net.WebUtility.HtmlDecode(WebUiStartTests.Site.PostBack(_web.Client, "Default.aspx?section=AdminSettings", "__EVENTTARGET=ctl00$lnkUpdate").Result.Content.ReadAsStringAsync().Result);
                Assert.Contains("UpdateFrame('/Admin/frmLicenseManager.aspx');", settings);
                Assert.Contains("GenericPopup(\"/frmCheckUp.aspx\", \"CheckupWindow\"", settings);
            }
            finally
            {
                _web.Client.GetAsync("Logout.aspx").Wait();
            }
        }
    }
}
