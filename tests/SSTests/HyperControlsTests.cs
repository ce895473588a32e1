/*
 * Exercises the grid, setting and pager controls of EvbeDex.HyperControls. The first test writes
 * an ASPX page into a temporary application folder and serves it through the SeldeLin web server
 * on a free local port. It then replays a header-click postback with one box checked and reads
 * back the re-sorted rows and the checked IDs. The other tests drive controls directly, with no
 * server: a SuperHyperGrid bound to a window of rows, a date column given a database null, setting
 * validation, a read-only IP range and the pager's page arithmetic.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Net;
using System.Net.Http;
using System.Text.RegularExpressions;
using System.Threading.Tasks;
using EvbeDex.HyperControls;
using SeldeLin;
using Xunit;

namespace SSTests
{
    public class HyperControlsTests
    {
        /// <summary>
        /// Binds only on the first request. On a postback the SortChanged handler rebinds,
        /// reversing the rows when SortString is "Name desc", and OnPreRender writes the checked
        /// row IDs into the label so the test can read them from the response. The checkbox column
        /// keyed on Id names each box Grid1_CB_ followed by the row's Id.
        /// </summary>
        private const string GridPage = @"<%@ Page Language=""C#"" %>
<%@ Import Namespace=""System.Collections.Generic"" %>
<%@ Import Namespace=""EvbeDex.HyperControls"" %>
<%@ Register Assembly=""EvbeDex.HyperControls"" Namespace=""EvbeDex.HyperControls"" TagPrefix=""hc"" %>
<script runat=""server"">
public class Row { public int Id { get; set; } public string Name { get; set; } }
protected override void OnInit(EventArgs e) { base.OnInit(e); Grid1.SortChanged += (s, a) => Bind(); }
void Page_Load(object sender, EventArgs e) { if (!IsPostBack) { Grid1.SortString = ""Name""; Bind(); } }
void Bind()
{
    Grid1.Columns = new List<HGDataColumn> { new HGCheckBoxColumn(""Id""), new HGDataColumn(""Name"", ""Name"") { AutoSort = ""Name"" } };
    List<Row> rows = new List<Row> { new Row { Id = 1, Name = ""Alpha"" }, new Row { Id = 2, Name = ""Beta"" }, new Row { Id = 3, Name = ""Gamma"" } };
    if (Grid1.SortString == ""Name desc"") rows.Reverse();
    Grid1.QuickBind(rows);
}
protected override void OnPreRender(EventArgs e) { base.OnPreRender(e); Checked.Text = ""checked:"" + string.Join("","", Grid1.CheckedRows.ToArray()); }
</script>
<form runat=""server""><hc:HyperGrid ID=""Grid1"" runat=""server"" /><asp:Label ID=""Checked"" runat=""server"" /></form>";

        // A grid page served by the product's web server: the bound rows render with the client
        // script the grid asks for, a header click sorts through SortString, and the posted
        // checkbox comes back in CheckedRows.
        [Fact]
        public async Task HyperGridRendersSortsAndReadsCheckedRows()
        {
            string root = Path.Combine(Path.GetTempPath(), "hypergrid-" + Guid.NewGuid().ToString("N"));
            // The page's Register and Import directives resolve these assemblies from the
            // application's bin folder, so both are copied there from the test output folder.
            Directory.CreateDirectory(Path.Combine(root, "bin"));
            File.WriteAllText(Path.Combine(root, "Default.aspx"), GridPage);
            foreach (string dll in new[] { "EvbeDex.HyperControls.dll", "EvbeDex.dll" })
                File.Copy(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, dll), Path.Combine(root, "bin", dll));
            int port = EvbeDexEventsFtpTests.FreePort();

            WebServer server = new WebServer(new AppSettingsData { ApplicationPath = root, BoundIpAddress = "127.0.0.1", BoundPort = port });
            server.Start();
            try
            {
                HttpClient client = new HttpClient { BaseAddress = new Uri("http://127.0.0.1:" + port + "/") };
                string page = await client.GetStringAsync("Default.aspx");
                // (.|\n)* lets the match span line breaks. The initial SortString "Name" keeps the
                // rows in ascending order.
                Assert.Matches("Alpha(.|\\n)*Beta(.|\\n)*Gamma", page);
                Assert.Contains("name=\"Grid1_CB_2\"", page);
                // While the grid is sorted by Name, the Name header's postback asks for the
                // descending order.
                Assert.Contains("__doPostBack('Grid1','sort=Name desc')", page);
                Assert.Contains("Grid1 = new HyperGrid('Grid1', true, '', '', '', null, 0, null, null, null, false, 2, '{0} selected items', false);", page);
                // The resource URL is HTML-encoded inside the src attribute, so it is decoded
                // before it is fetched.
                string script = await client.GetStringAsync(WebUtility.HtmlDecode(Regex.Match(page, "src=\"(/WebResource.axd[^\"]+)\"").Groups[1].Value));
                Assert.Contains("function HyperGrid(", script);

                Dictionary<string, string> form = new Dictionary<string, string>();
                // Copies every hidden double-underscore field of the page, such as the view state,
                // so the post is accepted as a postback of this page.
                foreach (Match m in Regex.Matches(page, "name=\"(__\\w+)\" id=\"\\w+\" value=\"([^\"]*)\""))
                    form[m.Groups[1].Value] = WebUtility.HtmlDecode(m.Groups[2].Value);
                form["__EVENTTARGET"] = "Grid1";
                form["__EVENTARGUMENT"] = "sort=Name desc";
                // "on" is the value a browser posts for a checked box that has no value attribute;
                // here it checks the row with Id 2.
                form["Grid1_CB_2"] = "on";
                string posted = await (await client.PostAsync("Default.aspx", new FormUrlEncodedContent(form))).Content.ReadAsStringAsync();
                Assert.Matches("Gamma(.|\\n)*Beta(.|\\n)*Alpha", posted);
                Assert.Contains("<input type=\"checkbox\" name=\"Grid1_CB_2\" id=\"Grid1_CB_2\" checked=\"checked\" />", posted);
                // The trailing < requires the label text to end right after 2, so row 2 must be
                // the only checked row.
                Assert.Contains("checked:2<", posted);
            }
            finally
            {
                server.Stop();
                Directory.Delete(root, true);
            }
        }

        public class SiteRow
        {
            public int SiteID { get; set; }
            public string Name { get; set; }
        }

        // The grid web service binds a fresh SuperHyperGrid to one window of rows and hands back
        // its data: uids from the checkbox column, row numbers from StartRow, cells and URLs.
        [Fact]
        public void SuperHyperGridBuildsTheServicePageOfRows()
        {
            SuperHyperGrid grid = new SuperHyperGrid();
            grid.Columns = new List<HGDataColumn> { new HGCheckBoxColumn("SiteID"), new HGDataColumn("Name", "") };
            grid.AddColumn(new HGUrlColumn("SiteID", "frmSite.aspx?id={0}"));
            grid.DataSource = new List<SiteRow> { new SiteRow { SiteID = 7, Name = "www.example.com" }, new SiteRow { SiteID = 9, Name = "shop" } };
            // StartRow and TotalRows describe a 2-row window out of a 120-row set. The test shows
            // that totalRows comes back as given and is not counted from the data source.
            grid.StartRow = 50;
            grid.TotalRows = 120;
            grid.dirtyKey = "42";
            grid.DataBind();

            SuperHyperData data = grid.Data;
            Assert.Equal(120, data.totalRows);
            Assert.Equal("42", data.dirtyKey);
            Assert.Equal(new[] { "7", "9" }, Array.ConvertAll(data.rows, r => r.uid));
            // Rows are numbered from StartRow: the second row, at index 1, gets 50 + 1 = 51.
            Assert.Equal(51, data.rows[1].rowNumber);
            // Cell 0 belongs to the checkbox column, so the Name value sits at index 1.
            Assert.Equal("shop", data.rows[1].columns[1].v);
            // The URL column fills the {0} of its format with the row's SiteID, 9.
            Assert.Equal("frmSite.aspx?id=9", data.rows[1].urls[0]);
        }

        // A report row whose date column is a database null shows the dash.
        [Fact]
        public void DateTimeColumnShowsADashForADatabaseNull()
        {
            System.Data.DataTable table = new System.Data.DataTable();
            table.Columns.Add("When", typeof(DateTime));
            table.Rows.Add(DBNull.Value);
            Assert.Equal("-", new HGDateTimeColumn("When", "").RenderedString(table.DefaultView[0], "", 0));
        }

        // A setting refuses a bad value with the resource message the code names, and lets an
        // optional empty value and a good one through.
        [Fact]
        public void SettingsValidateWithTheReasonTheCodeGives()
        {
            string reason;
            IPSetting ip = new IPSetting { LabelResourceID = "@IPAddress" };
            // "10.0.0" has only three parts, so it fails, and the reason carries the validation
            // resource ID.
            ip.Text = "10.0.0";
            Assert.False(ip.Validate("", out reason));
            Assert.Contains("@Validation_IP", reason);
            ip.Text = "";
            Assert.True(ip.Validate("", out reason));
            ip.Text = "127.0.0.1";
            Assert.True(ip.Validate("", out reason));

            NumberSetting number = new NumberSetting { RequiredMaxValue = 10 };
            number.Text = "11";
            Assert.False(number.Validate("", out reason));
            Assert.Contains("@Validation_NumberLessThan", reason);
            // A setting in group "server" is not checked when Validate is called for group "site",
            // so the out-of-range 11 passes.
            number.ValidationGroup = "server";
            Assert.True(number.Validate("site", out reason));
        }

        // A read-only range shows both ends in place of its boxes, and a right label set after
        // the controls are made is the one rendered.
        [Fact]
        public void ReadOnlyIPRangeShowsItsRangeAndLateRightLabel()
        {
            IPSettingRange range = new IPSettingRange { ID = "txtIpRange", ReadOnly = true };
            // OnInit is protected, so it is called through reflection to build the child controls
            // without a page lifecycle.
            typeof(IPSettingRange).GetMethod("OnInit", System.Reflection.BindingFlags.NonPublic | System.Reflection.BindingFlags.Instance).Invoke(range, new object[] { EventArgs.Empty });
            range.Text = "10.0.0.1";
            range.Text2 = "10.0.0.9";
            // This is set after OnInit has built the controls, yet the render still uses it.
            range.RightLabelResourceID = "@Hosts";
            StringWriter writer = new StringWriter();
            range.RenderControl(new System.Web.UI.HtmlTextWriter(writer));
            // In read-only mode the range renders as "Text - Text2" in plain text, followed by the
            // right label in red brackets, with no input boxes.
            Assert.Matches(">10.0.0.1 - 10.0.0.9</span> <font color=red>\\[@Hosts\\]</font></td>", writer.ToString());
            Assert.DoesNotContain("<input", writer.ToString());
        }

        // The pager works out its pages from the item count, keeps the current page in range and
        // slices out the current page; the page links are a window around the current page.
        [Fact]
        public void PagerPageLimits()
        {
            HyperPager pager = new HyperPager { CurrentPageIndex = 5 };
            // A page size of 20 and 45 items gives ceil(45 / 20) = 3 pages, indexes 0 to 2, so the
            // requested index 5 is clamped to 2.
            pager.SetupPageLimits(20, 45);
            Assert.Equal(3, pager.TotalPages);
            Assert.Equal(2, pager.CurrentPageIndex);
            List<int> items = new List<int>();
            for (int i = 0; i < 45; i++) items.Add(i);
            // The last page starts at item 2 × 20 = 40 and holds only the 5 items left.
            Assert.Equal(new[] { 40, 41, 42, 43, 44 }, pager.GetPageInList(items));

            pager.SetupPageLimits(1, 20);
            pager.CurrentPageIndex = 18;
            // With 20 one-item pages and current index 18, the window is the nine indexes 11 to
            // 19, cut off at the last page.
            Assert.Equal(new List<int> { 11, 12, 13, 14, 15, 16, 17, 18, 19 }, pager.GetPagesToDraw());
            // With zero items there is no page, and the current index falls back to 0.
            pager.SetupPageLimits(20, 0);
            Assert.Equal(0, pager.CurrentPageIndex);
        }
    }
}
