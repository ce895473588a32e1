using System;
using System.Collections;
using System.Collections.Generic;
using RalveLia.Config.ConfigFiles;
using RalveLia.Config.Events;
using RalveLia.Config.SEO;

namespace RalveLia.Config {
	#region ConfigUser Class
	/// <summary>
	/// A user of a site and the user's report preferences, kept in the site's file. Site 0 holds
	/// the system administrator's preferences.
	/// </summary>
	[Serializable]
	public class ConfigUser {
		#region */ Account /*
		public int SiteID;
		public string UserName="";
		public string Password="";
		public string FirstName="";
		public string LastName="";
		/// <summary>
		/// "Admin" or "User".
		/// </summary>
		public string SecurityLevel="User";
		public bool IsSiteOwner=false;
		public string EmailForPasswordRecovery="";
		public string PasswordRecoveryGuid="";
		public string Email1="";
		public string Email2="";
		public string Email3="";
		#endregion

		#region */ Preferences /*
		public string Skin="";
		public int WizardStep=0;
		public int DefaultRowCount=10;
		public int DefaultReportRangeDays=30;
		public ReportRequestDateRangeOption DefaultDateRange=ReportRequestDateRangeOption.Last30Days;
		public bool ShowCharts=true;
		public bool ShowPercentagesInReportColumns=true;
		public bool ResolveIPs=false;
		public bool AutoGenReports=false;
		public string ChartRenderMethod="";
		public SeoChartViewOption SeoChartVisibility=SeoChartViewOption.AllCharts;
		public string DefaultFilterSetGuid="";
		public FilterSet[] filterSets=new FilterSet[0];
		public ConfigGlobalFilters[] GlobalFilters=new ConfigGlobalFilters[0];
		public ConfigReportItemFilter[] ReportItemFilters=new ConfigReportItemFilter[0];
		public ConfigList<CustomReport> CustomReports=new ConfigList<CustomReport>();
		public ConfigList<FavoriteReportRequest> FavoriteReports=new ConfigList<FavoriteReportRequest>();
		public ConfigList<ConfigScheduledReport> ScheduledReports=new ConfigList<ConfigScheduledReport>();
		public List<EventGroupEntity> EventGroups=new List<EventGroupEntity>();
		public List<EventProfileEntity> EventProfiles=new List<EventProfileEntity>();
		#endregion

		public ConfigUser() {
		}

		public static ConfigUser[] GetAllForSite(int siteID) {
			SiteConfigFile file=SiteConfigFile.Load(siteID);
			return file==null || file.Users==null ? new ConfigUser[0] : file.Users;
		}

		public static ConfigUser GetOne(int siteID, string userName) {
			return GetOne(siteID, userName, false);
		}

		/// <summary>
		/// The user with the name (without regard to case). Site 0 always gives a user: the system
		/// administrator's preferences, new until saved. An impersonating administrator gets the
		/// site owner. Otherwise null when there is no such user.
		/// </summary>
		public static ConfigUser GetOne(int siteID, string userName, bool isImpersonating) {
			ConfigUser[] users=GetAllForSite(siteID);
			ConfigUser user=Array.Find(users, delegate(ConfigUser u) { return string.Compare(u.UserName, userName, true)==0; });
			if(user!=null) {
				return user;
			}
			if(siteID==0) {
				user=new ConfigUser();
				user.UserName=userName;
				user.SecurityLevel="Admin";
				user.IsSiteOwner=true;
				return user;
			}
			return isImpersonating ? GetSiteOwner(siteID) : null;
		}

		/// <summary>
		/// The user marked as the site's owner, else null.
		/// </summary>
		public static ConfigUser GetSiteOwner(int siteID) {
			return Array.Find(GetAllForSite(siteID), delegate(ConfigUser u) { return u.IsSiteOwner; });
		}

		public static void Delete(int siteID, string userName) {
			SiteConfigFile.Update(siteID, delegate(SiteConfigFile file) {
				file.Users=Array.FindAll(file.Users ?? new ConfigUser[0], delegate(ConfigUser u) { return string.Compare(u.UserName, userName, true)!=0; });
			});
		}

		/// <summary>
		/// Adds the user to its site's file, or replaces the user of the same name.
		/// </summary>
		public void Save() {
			SiteConfigFile.Update(SiteID, delegate(SiteConfigFile file) {
				List<ConfigUser> users=new List<ConfigUser>(file.Users ?? new ConfigUser[0]);
				int i=users.FindIndex(delegate(ConfigUser u) { return string.Compare(u.UserName, UserName, true)==0; });
				if(i>=0) {
					users[i]=this;
				} else {
					users.Add(this);
				}
				file.Users=users.ToArray();
			});
		}

		public ConfigSite GetSite() {
			return ConfigSite.GetOne(SiteID);
		}

		/// <summary>
		/// The filter set with the guid; with no guid the user's default set; null when none is found.
		/// </summary>
		public FilterSet GetFilterSetWithDefault(string guid) {
			if(string.IsNullOrEmpty(guid)) {
				guid=DefaultFilterSetGuid;
			}
			return Array.Find(filterSets, delegate(FilterSet f) { return f.guid==guid; });
		}
	}
	#endregion
}
