using System;
using System.IO;
using System.Web;
using System.Web.UI;
using EvbeDex.Web.HttpHandlers;
using EvbeDex.Web.WebControls;
using Xunit;

namespace SSTests
{
    public class EvbeDexWebTests
    {
        // A page's menu bar renders its items as links: a plain item posts back to the bar with
        // its unique ID, and that postback raises the item's Click and the bar's Clicked.
        [Fact]
        public void MenuBarRendersItemsAndRaisesTheClickedItem()
        {
            Page page = new Page();
            MenuBar bar = new MenuBar { ID = "menuItems" };
            MenuItem save = new MenuItem { ID = "btnSave", Text = "Save" };
            page.Controls.Add(bar);
            bar.Items.Add(save);
            bar.Items.Add(new MenuItem { ID = "btnHelp", Text = "Help", NavigateUrl = "http://localhost/help" });

            StringWriter writer = new StringWriter();
            bar.RenderControl(new HtmlTextWriter(writer));
            string html = HttpUtility.HtmlDecode(writer.ToString());
            Assert.Contains("<ul id=\"menuItems\" class=\"MenuBar\">", html);
            Assert.Contains("href=\"javascript:__doPostBack('menuItems','menuItems$btnSave')\">Save</a>", html);
            Assert.Contains("href=\"http://localhost/help\">Help</a>", html);

            MenuItem clicked = null;
            bool saveClicked = false;
            bar.Clicked += (s, e) => clicked = e.ClickedItem;
            save.Click += (s, e) => saveClicked = true;
            ((IPostBackEventHandler)bar).RaisePostBackEvent("menuItems$btnSave");
            Assert.Same(save, clicked);
            Assert.True(saveClicked);
        }

        // Checkable items of a group act as radio buttons: checking one value unchecks the rest,
        // and the checked value reads back as text or number (null when nothing is checked).
        [Fact]
        public void CheckItemChecksOneValueOfItsGroup()
        {
            MenuItem menu = new MenuItem();
            foreach (string value in new[] { "10", "25", "50" })
                menu.Items.Add(new MenuItem { Value = value, Checkable = true, Checkgroup = "rowCount", Checked = value == "10" });
            Assert.Equal(10, menu.CheckedValueInt("rowCount"));
            menu.CheckItem(50, "rowCount");
            Assert.Equal("50", menu.CheckedValue("rowCount"));
            Assert.Single(menu.CheckedItems());
            menu.CheckItem("none", "rowCount");
            Assert.Null(menu.CheckedValueInt("rowCount"));
        }

        // Served style sheets take their "@name: value;" definitions out and put the values in
        // place of the uses; the application's personalization colours win over the defaults.
        [Fact]
        public void LessVariablesAreReplacedAndOverridden()
        {
            EventHandler<CssHandler.GetLessVariablesEventArgs> colours = (s, e) => e.LessVariables.Add("@buttonbar-color", "#123456");
            CssHandler.OnGetLessVariables += colours;
            try
            {
                string css = CssHandler.ApplyLessVariables("@link: #00f;\n@buttonbar-color: #fff;\na { color: @link; }\n.bar { background: @buttonbar-color; }\n@media print { a { color: @link; } }");
                Assert.DoesNotContain("@link", css);
                Assert.Contains("a { color: #00f; }", css);
                Assert.Contains(".bar { background: #123456; }", css);
                Assert.Contains("@media print", css);
            }
            finally
            {
                CssHandler.OnGetLessVariables -= colours;
            }
        }
    }
}
