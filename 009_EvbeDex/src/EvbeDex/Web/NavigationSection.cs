using System;
using System.Collections.Generic;
using System.Linq;
using System.Web;
using System.Web.SessionState;

namespace EvbeDex.Web
{
    /// <summary>
    /// A section of the shell's navigation (its top bar entry with the side panels it shows), of
    /// one user type ("Admin" or "User"). The application loads the sections into Navigation and
    /// decides their requirements through CheckRequirements.
    /// </summary>
    public class NavigationSection
    {
        public const string SessionCurrentKey = "NavigationSessionCurrent";

        /// <summary>
        /// The sections by lower-cased name, in the order they were added.
        /// </summary>
        public static readonly Dictionary<string, NavigationSection> Navigation = new Dictionary<string, NavigationSection>();

        /// <summary>
        /// Gives the user type of the current request; the application sets it at start-up.
        /// </summary>
        public static Func<string> GetUserType = () => "User";

        /// <summary>
        /// Decides whether the section's requirements are met; every handler must agree.
        /// </summary>
        public event Func<string[], bool> CheckRequirements;

        public NavigationSection(string languageEntry, string sectionName, string type, string defaultPage, string panelBarTemplate)
        {
            LanguageEntry = languageEntry;
            SectionName = sectionName;
            Type = type;
            DefaultPage = defaultPage;
            PanelBarTemplates = new List<string>();
            if (!string.IsNullOrEmpty(panelBarTemplate))
                PanelBarTemplates.Add(panelBarTemplate);
            Requirements = new string[0];
        }

        public string LanguageEntry { get; private set; }
        public string SectionName { get; private set; }
        public string Type { get; private set; }
        public string DefaultPage { get; private set; }
        public List<string> PanelBarTemplates { get; private set; }
        public bool RecallPage { get; set; }
        public bool NoLeftTree { get; set; }
        public string[] Requirements { get; set; }

        public bool FireCheckRequirements()
        {
            if (CheckRequirements == null)
                return true;
            return CheckRequirements.GetInvocationList().Cast<Func<string[], bool>>().All(check => check(Requirements ?? new string[0]));
        }

        private static NavigationSection Find(string name)
        {
            NavigationSection section;
            return name != null && Navigation.TryGetValue(name.ToLowerInvariant(), out section) ? section : null;
        }

        /// <summary>
        /// Stores the named section as the current one, when it exists.
        /// </summary>
        public static void SetCurrentSection(HttpSessionState session, string sectionName, string sessionKey)
        {
            NavigationSection section = Find(sectionName);
            if (section != null)
                session[sessionKey] = section.SectionName;
        }

        /// <summary>
        /// The current section: the one stored in the session, else the one in the TopBarSection
        /// cookie value; null when neither names a section.
        /// </summary>
        public static NavigationSection GetCurrentSection(HttpRequest request)
        {
            HttpContext context = HttpContext.Current;
            NavigationSection section = context != null && context.Session != null ? Find(context.Session[SessionCurrentKey] as string) : null;
            return section ?? Find(CookieParser.GetCookieHashValue(request, "TopBarSection"));
        }

        /// <summary>
        /// The first section of the current user type whose requirements are met; with
        /// hideUserListing the user listing sections (named "...Users") are passed over.
        /// </summary>
        public static NavigationSection GetDefaultSection(bool hideUserListing = false)
        {
            string type = GetUserType();
            return Navigation.Values.FirstOrDefault(s => string.Equals(s.Type, type, StringComparison.OrdinalIgnoreCase) && s.FireCheckRequirements() &&
                                                         !(hideUserListing && s.SectionName.EndsWith("Users", StringComparison.OrdinalIgnoreCase)));
        }
    }
}
