/*
 * Defines the site shape the sites API sends and receives, with its users and log locations. The
 * two-argument constructor builds it from a stored site and its settings. The parameterless one
 * serves model binding, after which Web API calls Validate, so SiteValidator's rules feed model
 * state.
 */
using System.Collections.Generic;
using System.ComponentModel.DataAnnotations;
using System.Linq;
using RalveLia.Config.ConfigFiles;
using SSWeb.HelperClasses.ExtensionMethods;


namespace SSWeb.Controllers.Api.Models
{
    public class Site : System.ComponentModel.DataAnnotations.IValidatableObject
    {
        public Site()
        {
        }


        public Site(ConfigSite s, ConfigSiteSettings ss)
        {
            Id = s.ID;
            Name = s.Name;
            ServerId = s.ServerID;
            WebsiteUrl = ss.DomainUrl;
            // A user is flagged admin when the security level is exactly "Admin" or the user owns
            // the site. Password is always set to null here, so a Site built from storage never
            // carries one.
            Users = ConfigUser.GetAllForSite(s.ID).Select(p => new SiteUser { IsAdmin = p.SecurityLevel == "Admin" || p.IsSiteOwner, Password = null, Username = p.UserName, FirstName = p.FirstName, LastName = p.LastName }).ToList();
            LogLocations = ss.LogLocations.Select(p => new SiteLogLocation { CompressDays = p.CompressDays, FileWildcard = p.FileWildcard, IncludeArchiveFiles = p.IncludeArchiveFiles, IncludeSubdirectories = p.IncludeSubdirectories, LocationGuid = p.LocationGuid, MaxDays = p.MaxDays, PhysicalPath = p.FilePath }).ToList();
        }


        public int Id { get; set; }
        public int ServerId { get; set; }
        public string Name { get; set; }
        public string WebsiteUrl { get; set; }
        public List<SiteUser> Users { get; set; }
        public List<SiteLogLocation> LogLocations { get; set; }

        /// <summary>
        /// Runs the FluentValidation rules and returns them as data-annotation results, which is
        /// how failures reach the model state that ValidationResponseFilter checks.
        /// </summary>
        public IEnumerable<ValidationResult> Validate(ValidationContext validationContext)
        {
            return new SiteValidator().Validate(this).ToValidationResult();
        }
    }


    public class SiteLogLocation
    {
        public string LocationGuid { get; set; }
        public string FileWildcard { get; set; }
        public int MaxDays { get; set; }
        public int CompressDays { get; set; }
        public bool IncludeArchiveFiles { get; set; }
        public bool IncludeSubdirectories { get; set; }
        public string PhysicalPath { get; set; }
    }


    public class SiteUser
    {
        public string Username { get; set; }
        /// <summary>
        /// With IgnoreAndPopulate, a null Password is left out of serialized JSON, and when it is
        /// absent from input it is filled with its default, null.
        /// </summary>
        [Newtonsoft.Json.JsonProperty(DefaultValueHandling = Newtonsoft.Json.DefaultValueHandling.IgnoreAndPopulate)]
        public string Password { get; set; }
        public string FirstName { get; set; }
        public string LastName { get; set; }
        public bool IsAdmin { get; set; }
    }
}
