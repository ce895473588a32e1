/*
 * Holds the FluentValidation rules for a posted Site. Name and URL must be non-empty, the server
 * ID must resolve to an existing server, and the user list must be non-empty with at least one
 * admin.
 */
using System.Linq;
using FluentValidation;
using RalveLia.Config.ConfigFiles;


namespace SSWeb.Controllers.Api.Models
{
    class SiteValidator : AbstractValidator<Site>
    {
        public SiteValidator()
        {
            RuleFor(p => p.Name).NotEmpty();
            RuleFor(p => p.WebsiteUrl).NotEmpty();
            RuleFor(p => p.ServerId).Must(p => ConfigServer.GetOne(p) != null).WithMessage("Server ID does not exist");
            RuleFor(p => p.Users).NotEmpty().Must(p => p.Count(m => m.IsAdmin) > 0).WithMessage("At least one administrator must be defined");
        }
    }
}
