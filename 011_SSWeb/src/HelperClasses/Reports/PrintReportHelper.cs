/*
 * Holds a report request together with a ReportRenderer built for the current user and that user's
 * site.
 */
namespace SSWeb.HelperClasses.Reports
{
    using RalveLia.Config.ConfigFiles;

    public class PrintReportHelper
    {
        private readonly ReportRenderer _renderer;
        private readonly ReportRequestInfo _requestData;
        public ConfigSeoSettings SiteSeoSettings;
        private ConfigUser _currentUser;
        public string Requestor = "";

        public PrintReportHelper(ReportRequestInfo requestData)
        {
            // CurrentUser is read first here, so Global.CurrentUser must be available when the
            // helper is constructed.
            _renderer = new ReportRenderer(CurrentUser, ConfigSite.GetOne(CurrentUser.SiteID));
            _requestData = requestData;
        }

        private ConfigUser CurrentUser
        {
            // The user is cached after the first non-null read; a null result is read again on the
            // next access.
            get { return _currentUser ?? (_currentUser = Global.CurrentUser); }
        }
    }
}
