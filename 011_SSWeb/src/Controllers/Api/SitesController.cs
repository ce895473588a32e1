/*
 * Lists, fetches, creates and deletes sites under api/sites, mapping between the stored ConfigSite
 * and ConfigSiteSettings records and the Site model. Creation runs in a fixed order. It checks for
 * an ID conflict and the license's site cap, then reserves an ID and saves the site under a shared
 * lock. It then saves the users and the settings and notifies the service. Deletion asks the
 * site's server, if active, to remove it before the configuration entry is dropped.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Net;
using System.Net.Http;
using System.Web.Http;
using RalveLia.Config.ConfigFiles;
using SSWeb.Controllers.Api.Models;
using SSWeb.Controllers.Filters;
using SSWeb.HelperClasses;
using SSWeb.HelperClasses.Licensing;


namespace SSWeb.Controllers.Api
{
    [RoutePrefix("api/sites")]
    public class SitesController : ApiController
    {
        /// <summary>
        /// Static, so one lock serves every request: the free-ID lookup and the site save finish
        /// before another request can look for a free ID.
        /// </summary>
        static object SiteCreationLocker = new object();

        /// <summary>
        /// Yields one Site per stored site, loading each one's settings lazily as the caller
        /// enumerates the result.
        /// </summary>
        public IEnumerable<Site> Get([FromUri] string fields = null, [FromUri] int skip = 0, [FromUri] int take = int.MaxValue, [FromUri] string sort = null)
        {
            var sites = ConfigSite.GetAll();
            foreach (var s in sites)
            {
                var ss = ConfigSiteSettings.GetOne(s.ID);
                yield return new Site(s, ss);
            }
        }

        /// <summary>
        /// The filter answers with 400 and the model-state errors, including SiteValidator
        /// failures, before this body runs, so site.Users and site.WebsiteUrl are non-empty below.
        /// </summary>
        [ValidationResponseFilter]
        public HttpResponseMessage Post([FromBody] Site site)
        {
            // Only 1 with a provided Id
            if (site.Id > 0 && ConfigSiteSettings.GetOne(site.Id) != null)
                return Request.CreateErrorResponse(HttpStatusCode.Conflict, "Site already exists");

            // Make sure they have room to add Sites first
            if (LicensingHelper.ProductLicense.MaxSites != -1 && ConfigSite.GetAll().Length >= LicensingHelper.ProductLicense.MaxSites)
                return Request.CreateErrorResponse(HttpStatusCode.UpgradeRequired, "You have reached the maximum number of sites that your license allows.  Please contact Examplesoft to learn how to increase the number of sites you can run concurrently.");

            // A license MaxSites of -1 in the check above means unlimited. Here an Id of zero or
            // less means the caller wants one assigned.
            var s = new ConfigSite { ServerID = site.ServerId, ID = site.Id, Name = site.Name };
            // Inside the lock a non-positive Id is replaced by a free ID and written to both the
            // model and the record before saving, so the response and Location header carry the
            // real ID.
            lock (SiteCreationLocker)
            {
                if (site.Id <= 0)
                {
                    site.Id = RalveLia.Config.AppConfigFile.GetFreeSiteID();
                    s.ID = site.Id;
                }

                s.Save();
            }

            // Only the first admin in list order becomes site owner. Later admins get Admin level
            // without ownership, e.g. users [User, Admin, Admin] make only the second entry the
            // owner.
            bool hasAdmin = false;
            foreach (var user in site.Users)
            {
                var c = new ConfigUser { FirstName = user.FirstName, LastName = user.LastName, UserName = user.Username, SiteID = site.Id, Password = user.Password, IsSiteOwner = user.IsAdmin && !hasAdmin, SecurityLevel = user.IsAdmin ? "Admin" : "User" };
                c.Save();

                if (user.IsAdmin && !hasAdmin)
                    hasAdmin = true;
            }


            site.WebsiteUrl = site.WebsiteUrl.StartsWithInvariant("http") ? site.WebsiteUrl : "http://" + site.WebsiteUrl;
            var ss = new ConfigSiteSettings();
            ss.ServerID = site.ServerId;
            ss.SiteID = site.Id;
            ss.DomainName = site.Name;
            ss.DomainUrl = site.WebsiteUrl;
            ss.SmarterLogPath = AppConfigFile.Settings.DefaultSmarterLogDir;
            ss.SeoEnabled = false;
            // Tuning starts from the configuration defaults and is tagged with this site's ID
            // before being saved and sent to the service.
            ss.siteTuning = ConfigSiteTuning.GetConfigDefaults;
            ss.siteTuning.siteId = ss.SiteID;
            // The log locations as GetSite gives them back.
            ss.LogLocations = site.LogLocations?.Select(p => new ConfigLogLocation { LocationGuid = p.LocationGuid ?? Guid.NewGuid().ToString("N"), FilePath = p.PhysicalPath, FileWildcard = p.FileWildcard ?? "*.log",
                MaxDays = p.MaxDays, CompressDays = p.CompressDays, IncludeArchiveFiles = p.IncludeArchiveFiles, IncludeSubdirectories = p.IncludeSubdirectories }).ToList() ?? ss.LogLocations;
            // Saved with log locations as mapped just above. Without posted locations the settings
            // keep their own list; posted entries lacking a GUID get a new 32-hex-digit one, and
            // missing wildcards become *.log.
            ss.Save();

            // Errors while notifying the service are discarded, so the site remains created and
            // 201 is still returned.
            try
            {
                ServiceCommunication.UpdateOneSite(ss.SiteID);
                ServiceCommunication.SetSiteTuning(ss.siteTuning);
            }
            catch { }

            // Points the Location header at the new site through the DefaultApi route and returns
            // the Site, now holding its final ID, with 201 Created.
            var url = Url.Link("DefaultApi", new { resource = "sites", id = site.Id });
            var response = Request.CreateResponse(HttpStatusCode.Created, site);
            response.Headers.Location = new Uri(url);
            return response;
        }

        public void Put(int[] ids)
        {
        }

        /// <summary>
        /// An unknown ID ends the request with 404 through HttpResponseException.
        /// </summary>
        [HttpGet, Route("{id}")]
        public Site GetSite(int id, [FromUri]string fields = null)
        {
            var s = ConfigSite.GetOne(id);
            if (s == null)
                throw new HttpResponseException(HttpStatusCode.NotFound);
            var ss = ConfigSiteSettings.GetOne(s.ID);

            return new Site(s, ss);
        }

        [HttpPut]
        [Route("{id}")]
        [ValidationResponseFilter]
        public void UpdateSite(int id, [FromBody]Site site)
        {
        }

        /// <summary>
        /// If the site's server is reported active, it is asked to delete the site, and also its
        /// files when deleteFiles is true, the default. The configuration entry is removed either
        /// way, and 204 is returned; an unknown ID gives 404.
        /// </summary>
        [HttpDelete, Route("{id}")]
        public HttpResponseMessage DeleteSite(int id, [FromUri]bool deleteFiles = true)
        {
            var site = ConfigSite.GetOne(id);
            if (site == null)
                return Request.CreateResponse(HttpStatusCode.NotFound);

            var server = site.GetServer();
            if (ServiceCheck.IsServerActive(server.ID))
            {
                var s = QueryHelperFunctions.GetServerOperationsObject(server.IP, -1);
                using (new EvbeDex.Common.IO.Logging.RemotingTracker("DeleteSite"))
                    s.DeleteSite(id, deleteFiles);
            }

            ConfigSite.Delete(id);
            return Request.CreateResponse(HttpStatusCode.NoContent);
        }
    }
}
