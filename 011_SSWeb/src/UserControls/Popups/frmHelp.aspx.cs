using System;
using System.Reflection;
using EvbeDex.Common;
using EvbeDex.Common.Utilities;
using SSWeb.HelperClasses;
using SSWeb.HelperClasses.Utility;

namespace SSWeb.UserControls.Popups
{
	public partial class frmHelp : CustomPage
	{
		protected void Page_Load(object sender, EventArgs e)
		{
			var url = Request.QueryString["url"];
			if (string.IsNullOrEmpty(url)) url = "";
			// Leading and trailing spaces and slashes are removed and the result is lowercased;
			// for example "/Admin/Sites/" becomes "admin/sites".
			url = url.Trim(new[] { ' ', '/' }).ToLowerInvariant();

			var extraInfo = Request.QueryString["extraInfo"];
			if (string.IsNullOrEmpty(extraInfo)) extraInfo = "";
			var helpLocation = UtilityFunctions.GetHelpUrl();
			var pageValue = string.IsNullOrEmpty(extraInfo) ? XSSHelper.SanitizeForAHref(url) : XSSHelper.SanitizeForAHref(extraInfo);

			HelpContents.Text = string.Format(@"<a target='_blank' href=""{0}"">{1}</a>", helpLocation, Strings.MENU.HelpTopics);
			HelpForThisPage.Text = string.Format(@"<a target='_blank' href=""{0}&page={1}"">{2}</a>", helpLocation, pageValue, Strings.MENU.HelpForThisPage);
			HelpSearch.Text = string.Format(@"<a target='_blank' href=""{0}&page=search"">{1}</a>", helpLocation, Strings.MENU.HelpSearch);		
			// ToString(3) keeps only the first three parts of the assembly version.
			ProductName.Text = ApplicationFriendlyName + " " + Assembly.GetExecutingAssembly().GetName(false).Version.ToString(3);
			CopyrightPlaceholder.Text = ResourceManager.CopyrightHtml;
		}
	}
}
