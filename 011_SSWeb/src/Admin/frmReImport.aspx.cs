using SSWeb.HelperClasses;

namespace SSWeb.Admin
{
    /// <summary>
    /// Asks, then reimports the site of SiteID or the sites of SiteIDs: as reprocessing, with the
    /// reimport action.
    /// </summary>
    public class frmReImport : frmReprocessSite
    {
        protected override string Action => "reimporting";

        protected override string PageTitle => Strings.MENU.ReimportSite;

        protected override string Note => Strings.Admin.frmReImport.NoteReimportSite;
    }
}
