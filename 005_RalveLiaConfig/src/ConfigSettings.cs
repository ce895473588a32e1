using System;
using System.Collections;
using System.Collections.Generic;
using System.Xml.Serialization;

namespace RalveLia.Config {
	#region ConfigSettings Class
	/// <summary>
	/// The system-wide settings, kept in App_Data/Config/AppConfig.xml through AppConfigFile.Settings.
	/// </summary>
	[Serializable]
	public class ConfigSettings {
		#region */ Administration /*
		public string RalveLiaAdmin="admin";
		public string RalveLiaPassword="admin";
		public string WebServiceAuthorizationCode="";
		public string Skin="Default";
		public bool AllowSkinOverrideBySite=true;
		public bool AllowMarketing=true;
		public bool AllowSiteSmtpOverride=true;
		public int RowsPerPage=20;
		public string RowOptionsList="10,25,50,100,250";
		public List<int> SitesColumnsData=new List<int>();
		public int WelcomeWizardProgress=0;
		public bool DoAdminGettingStartedPopup=true;
		public GettingStartedStatus GettingStartedStatus=new GettingStartedStatus();
		public bool SidebarEnabled=true;
		public bool SidebarHelpEnabled=true;
		public bool SidebarUpdateAlertsEnabled=true;
		public string CustomHelpText="";
		public string CustomHelpUrl="";
		public bool SystemAllowPersonlization=false;
		public bool SystemEnableCustomCss=false;
		public string SystemCustomCss="";
		public string SystemThemeGuid="";
		public string SystemPersonalizationPrimaryColor="";
		public string SystemPersonalizationSecondaryColor="";
		public string SystemPersonalizationLinkColor="";
		public int StandardFontSize=7;
		#endregion

		#region */ Licensing /*
		public string LicenseKey="";
		public string ActivationKey="";
		public string ActivationKeyMethod="";
		public string ActivationSignature="";
		public string ActivationSignatureMethod="";
		public string LastActivationResult="";
		public bool LicensingScreenShown=false;
		public string NextLeaseAutomaticActivation="";
		public string LastLeaseExpirationNotificationDate="";
		public string ExpirationNotification="";
		public DateTime DateUpgradeProtectionReminderOccurredUTC=DateTime.MinValue;
		public List<int> UsedReminderIdList=new List<int>();
		public List<int> ExternallyFiredReminderIDs=new List<int>();
		#endregion

		#region */ E-mail /*
		public string DefaultSMTPServer="";
		public int SmtpPort=25;
		public bool EnableSmtpAuth=false;
		public bool EnableSmtpSsl=false;
		public string SmtpAuthUsername="";
		public string SmtpAuthPassword="";
		public string FromEmailAddress="";
		public string ProblemEmailAddress="";
		public string ProblemSMTPServer="";
		public bool SendProblemEmails=false;
		public bool EmailReportsSendErrorEmails=false;
		public bool EmailReportsSendOverTimeEmail=false;
		public int EmailReportsSendInterval=60;
		public int EmailReportsSleepTime=1000;
		public int EmailReportsMaxRowsToReturn=100;
		public int EmailReportsThreadsToRunAtOnce=1;
		public int EmailReportsTotalTimeToProcess=60;
		public DateTime? CustomReportSendTime=null;
		#endregion

		#region */ Site defaults /*
		public int DefaultTimeZone=TimeZoneList.GetDefaultID();
		public string DefaultDocument="default.aspx;default.asp;default.htm;index.htm;index.html;index.php";
		public string DefaultSmarterLogDir="";
		public int DefaultSmarterLogFileMonths=-1;
		public int DefaultLogFileDays=-1;
		public int DefaultMaxMonthsHistory=-1;
		public int DefaultMaxSpaceMegs=-1;
		public int DefaultCustomReportItemLimit=20;
		public int DefaultCustomReportDayRange=30;
		public int DefaultStandardReportDayRange=30;
		public int DefaultNumberOfIPToResolve=0;
		public int DefaultNumberOfMiliSecondsToTryResolveIP=1000;
		public int DefaultLengthToKeepDNSCache=60;
		public int MaxThreadsToResolveAtOnce=5;
		public bool DefaultSeoEnabled=false;
		public int DefaultSeoMaxCampaigns=5;
		public int DefaultSeoMaxCompetitors=5;
		public int DefaultSeoMaxKeywords=25;
		public int DefaultSeoMaxRankingToRetrieve=50;
		public int[] DefaultSeoDisabledSearchEngines=new int[0];
		[XmlIgnore] public ArrayList PageExtensions=LoadDefaultPageExtensions();
		[XmlArray("PageExtensions"), XmlArrayItem("Ext")] public string[] PageExtensionsXml { get { return (string[])PageExtensions.ToArray(typeof(string)); } set { PageExtensions=new ArrayList(value); } }
		[XmlIgnore] public ArrayList DynamicPageExtensions=LoadDefaultDynamicExtensions();
		[XmlArray("DynamicPageExtensions"), XmlArrayItem("Ext")] public string[] DynamicPageExtensionsXml { get { return (string[])DynamicPageExtensions.ToArray(typeof(string)); } set { DynamicPageExtensions=new ArrayList(value); } }
		[XmlIgnore] public ArrayList DownloadExtensions=LoadDefaultDownloadExtension();
		[XmlArray("DownloadExtensions"), XmlArrayItem("Ext")] public string[] DownloadExtensionsXml { get { return (string[])DownloadExtensions.ToArray(typeof(string)); } set { DownloadExtensions=new ArrayList(value); } }
		[XmlIgnore] public ArrayList DocumentExtensions=LoadDefaultDocumentExtensions();
		[XmlArray("DocumentExtensions"), XmlArrayItem("Ext")] public string[] DocumentExtensionsXml { get { return (string[])DocumentExtensions.ToArray(typeof(string)); } set { DocumentExtensions=new ArrayList(value); } }
		[XmlIgnore] public ArrayList ImageExtensions=LoadDefaultImageExtensions();
		[XmlArray("ImageExtensions"), XmlArrayItem("Ext")] public string[] ImageExtensionsXml { get { return (string[])ImageExtensions.ToArray(typeof(string)); } set { ImageExtensions=new ArrayList(value); } }
		[XmlIgnore] public ArrayList HackAttemptExtensions=new ArrayList(new string[] { "ida", "idq", "htr", "printer" });
		[XmlArray("HackAttemptExtensions"), XmlArrayItem("Ext")] public string[] HackAttemptExtensionsXml { get { return (string[])HackAttemptExtensions.ToArray(typeof(string)); } set { HackAttemptExtensions=new ArrayList(value); } }
		#endregion

		#region */ Service defaults /*
		public string DefaultBasePriority="normal";
		public int DefaultDebugLevel=0;
		public int DefaultMaxSessionsPerSite=5000;
		public int DefaultReaderThreads=2;
		public int DefaultReaderTimeSlice=100;
		public int DefaultRowsBeforeSleep=1000;
		public int DefaultRowSleepTime=0;
		public int DefaultSessionTimeout=30;
		public int DefaultCompressLevel=5;
		public int DefaultIdleLoopsTime=60;
		public int DefaultProfileServerSetting=1;
		public bool DefaultCustomProfileServerSetting=false;
		public string DefaultImportTimeDayFrom="11:59 PM";
		public string DefaultImportTimeDayTo="12:00 AM";
		public int DefaultSiteTuningThreads=1;
		#endregion

		#region */ Default extension lists /*
		public static ArrayList LoadDefaultPageExtensions() {
			return new ArrayList(new string[] { "asp", "aspx", "htm", "html", "shtml", "php", "jsp", "cfm", "pl", "cgi" });
		}
		public static ArrayList LoadDefaultDynamicExtensions() {
			return new ArrayList(new string[] { "asp", "aspx", "php", "jsp", "cfm", "pl", "cgi" });
		}
		public static ArrayList LoadDefaultDownloadExtension() {
			return new ArrayList(new string[] { "zip", "exe", "msi", "gz", "tar", "rar", "iso" });
		}
		public static ArrayList LoadDefaultDocumentExtensions() {
			return new ArrayList(new string[] { "pdf", "doc", "docx", "xls", "xlsx", "ppt", "pptx", "txt", "rtf" });
		}
		public static ArrayList LoadDefaultImageExtensions() {
			return new ArrayList(new string[] { "gif", "jpg", "jpeg", "png", "bmp", "ico", "svg" });
		}
		#endregion
	}

	/// <summary>
	/// Progress of the administrator's getting started list; QuestionStatus holds one flag per task.
	/// </summary>
	[Serializable]
	public class GettingStartedStatus {
		public bool Completed=false;
		public bool WasShownAtLeastOnce=false;
		public bool[] QuestionStatus=new bool[4];
	}
	#endregion
}
