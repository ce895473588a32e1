using RalveLia.Config.ConfigFiles;
using RalveLia.Config.Remoting.POCO;

namespace RalveLia.Config.Remoting.Interfaces {
	/// <summary>
	/// The sites a service imports (tcp://host:50003/SiteList). AuthString is the service's
	/// connection key; the first key sent to a service without one becomes its key.
	/// SiteDefaults and SiteDetails are "OK: " followed by '|'-separated records.
	/// </summary>
	public interface ISiteList {
		void Reset(string AuthString);
		void FullSiteUpdate(string AuthString, string SiteDefaults, string SiteDetails);
		void FullSiteUpdate(string AuthString, string SiteDefaults, string SiteDetails, ConfigSeoSettings[] SeoSettings, ConfigSiteTuning[] TuningSettings);
		void SiteUpdate(string AuthString, string SiteDefaults, string SiteDetails);
		void SiteUpdate(string AuthString, string SiteDefaults, string SiteDetails, ConfigSeoSettings SeoSettings, ConfigSiteTuning TuningSettings);
		void AbortSiteReprocess(string AuthString, int SiteID);
		QueryStatusReturn QueryStatusForSite(string AuthString, int SiteID);
		QueryStatusReturn[] QueryStatusForAllSites(string AuthString);
	}
}
