using System;
using System.Collections.Generic;
using System.Linq;

namespace EvbeDex.Web
{
    /// <summary>
    /// The links of the shell's "New" menu, of one user type each, loaded by the application.
    /// </summary>
    public static class NavigationLinks
    {
        public class NavigationLink
        {
            public string Type, Text, Url, AutoGenerateKey, DefaultFor;
            public string[] Requirements;
            public bool IsModal, IsSeparator;
            /// <summary>Modal width and height, e.g. "600, 400".</summary>
            public string Dimensions;
        }

        public static readonly List<NavigationLink> Links = new List<NavigationLink>();

        /// <summary>
        /// Decides whether a link's requirements are met.
        /// </summary>
        public static event Func<string[], bool> CheckRequirements;

        public static void AddLink(string type, string text, string url, string autoGenerateKey, string requires, bool isModal, string dimensions, string defaultFor, bool isSeparator)
        {
            Links.Add(new NavigationLink
            {
                Type = type, Text = text, Url = url, AutoGenerateKey = autoGenerateKey, IsModal = isModal, Dimensions = dimensions, DefaultFor = defaultFor, IsSeparator = isSeparator,
                Requirements = (requires ?? string.Empty).Split(new[] { ',' }, StringSplitOptions.RemoveEmptyEntries).Select(r => r.Trim()).ToArray()
            });
        }
    }
}
