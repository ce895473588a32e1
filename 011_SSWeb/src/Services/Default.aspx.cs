/*
 * Builds the web services documentation page on each load. It reflects over the running assembly
 * to generate service descriptions and tabs, with links rooted at the site's Services/ path, and
 * writes both into literals. It also picks a disclaimer note based on the site root.
 */
using System;
using System.Web.UI;
using System.Web.UI.WebControls;

namespace SSWeb.Services
{
    public class Default : Page
    {
        protected Literal NoteText;
        protected Literal txtTabs;
        protected Literal txtDescription;

        protected void Page_Load(object sender, EventArgs e)
        {
            // Turning off view state keeps the large generated markup out of the page's view
            // state, which is safe because both literals are rebuilt on every load.
            txtDescription.EnableViewState = false;
            txtDescription.Text = EvbeDex.Web.Utility.WebServiceDocumentation.GenerateV2Documentation(System.Reflection.Assembly.GetExecutingAssembly(), EvbeDex.Web.WebPath.HttpAbsoluteRootPath + "Services/");
            txtTabs.EnableViewState = false;
            txtTabs.Text = EvbeDex.Web.Utility.WebServiceDocumentation.GenerateV2Tabs(System.Reflection.Assembly.GetExecutingAssembly(), EvbeDex.Web.WebPath.HttpAbsoluteRootPath + "Services/");
            // The shorter note is chosen when the absolute root path contains the fixed domain
            // text. Every other installation gets the longer note, which points readers to the
            // administrator's Settings documentation.
            NoteText.Text = (EvbeDex.Web.WebPath.HttpAbsoluteRootPath.ContainsInvariantSafe(".stats-vendor.example")) ? "<p>Web Services Documentation is version specific, and different installations of this product may offer different functionality.</p>" : "<p>Web Services Documentation is version specific and may include services that have not been released to the public yet or are not available in the version you are using. For the most accurate information, log into your installation as the System Administrator and review the documentation contained in the Settings area. If you have any additional questions, please contact the sales department by emailing <a href='mailto:sales@stats-vendor.example'>sales@stats-vendor.example</a>.</p>";
        }
    }
}
