/*
 * Builds the shared navigation tree from two XML files under App_Data/Navigation, tagging entries
 * from Navigation.xml as "User" and from AdminNavigation.xml as "Admin". LoadNavigation empties
 * NavigationSection.Navigation, hooks NsOnCheckRequirements as the link requirement check, then
 * streams each file. Each section or NewLink element goes to LoadSection or LoadLink, which
 * collect child element text up to the closing tag and register the result. NsOnCheckRequirements
 * later decides whether an entry's requirements hold for the active account and its site.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Web;
using System.Xml;
using RalveLia.Config.ConfigFiles;
using EvbeDex.Web;
using SSWeb.HelperClasses.Licensing;

namespace SSWeb.HelperClasses
{
	public static class RootNavigation
	{
		public static void LoadNavigation()
		{
			NavigationSection.Navigation.Clear();
			// Links share this one static requirement check, while each section gets its own
			// handler attached in LoadSection.
			NavigationLinks.CheckRequirements += NsOnCheckRequirements;

			// The User file is read first, so an Admin section whose name matches a User section
			// (ignoring case) replaces it in the dictionary.
			LoadNavigationFile("Navigation.xml", "User");
			LoadNavigationFile("AdminNavigation.xml", "Admin");
		}

		private static void LoadNavigationFile(string filename, string section)
		{
			using (XmlReader reader = XmlReader.Create(Path.Combine(WebPath.PhysicalAppPath, "App_Data", "Navigation", filename)))
			{
				while (reader.Read())
				{
					// When LoadSection or LoadLink returns, the reader is on the element's closing
					// tag, so this loop carries on with the next node after it.
					if (reader.NodeType == XmlNodeType.Element && reader.Name.EqualsInvariant("section"))
					{
						LoadSection(reader, section);
					}
					else if (reader.NodeType == XmlNodeType.Element && reader.Name.EqualsInvariant("NewLink"))
					{
						LoadLink(reader, section);
					}
				}
			}
		}

		private static void LoadLink(XmlReader reader, string type)
		{
			string text = string.Empty,
				backgroundUrl = string.Empty,
				lastElementName = string.Empty,
				autogeneratekey = string.Empty,
				requires = string.Empty;
			bool isModal = false;
			// Defaults used when a NewLink has no dimensions or defaultFor element.
			string dimensions = "600, 400";
			string defaultFor = "";

			// Only text nodes are kept, each stored under the most recent start-tag name, matched
			// ignoring case; unknown elements are skipped, an empty element such as <url/> leaves
			// the default, and a repeated element keeps its last value.
			while (reader.Read())
			{
				if (reader.NodeType == XmlNodeType.EndElement && reader.Name.ToLowerInvariant() == "newlink")
				{
					break;
				}

				switch (reader.NodeType)
				{
					case XmlNodeType.Element:
						lastElementName = reader.Name;
						break;
					case XmlNodeType.Text:
						switch (lastElementName.ToLowerInvariant())
						{
							case "text":
								text = reader.Value;
								break;
							case "url":
								backgroundUrl = reader.Value;
								break;
							case "autogeneratekey":
								autogeneratekey = reader.Value;
								break;
							case "requires":
								requires = reader.Value;
								break;
							case "ismodal":
								// bool.Parse accepts only "true" or "false" in any case; other
								// text throws FormatException, which stops the whole load.
								isModal = bool.Parse(reader.Value);
								break;
							case "dimensions":
								dimensions = reader.Value;
								break;
							case "defaultfor":
								defaultFor = reader.Value;
								break;
						}

						break;
				}
			}

			NavigationLinks.AddLink(type, text, backgroundUrl, autogeneratekey, requires, isModal, dimensions, defaultFor, false);
		}

		/// <summary>
		/// Reads a section the same way LoadLink reads a link, ending at the closing section tag.
		/// </summary>
		private static void LoadSection(XmlReader reader, string type)
		{
			string name = string.Empty,
				   lang = string.Empty,
				   ctl = string.Empty,
				   defaultPage = string.Empty,
				   lastElementName = string.Empty,
				   requires = string.Empty;
			bool recallPage = false,
				 noLeftTree = false;

			while (reader.Read())
			{
				if (reader.NodeType == XmlNodeType.EndElement && reader.Name.ToLowerInvariant() == "section")
				{
					break;
				}

				switch (reader.NodeType)
				{
					case XmlNodeType.Element:
						lastElementName = reader.Name;
						break;
					case XmlNodeType.Text:
						switch (lastElementName.ToLowerInvariant())
						{
							case "name":
								name = reader.Value;
								break;
							case "recallpage":
								recallPage = bool.Parse(reader.Value);
								break;
							case "nolefttree":
								noLeftTree = bool.Parse(reader.Value);
								break;
							case "languagestring":
								lang = reader.Value;
								break;
							case "usercontrol":
								ctl = reader.Value;
								break;
							case "defaultpage":
								defaultPage = reader.Value;
								break;
							case "requires":
								requires = reader.Value;
								break;
						}

						break;
				}
			}

			// The key is the lowercased name, so later sections with the same name overwrite
			// earlier ones; the comma-separated requires text becomes the array later handed to
			// NsOnCheckRequirements.
			NavigationSection.Navigation[name.ToLowerInvariant()] = new NavigationSection(lang, name, type, defaultPage, ctl)
			{
				RecallPage = recallPage,
				NoLeftTree = noLeftTree,
				Requirements = requires.SplitAndTrim(',')
			};

			NavigationSection.Navigation[name.ToLowerInvariant()].CheckRequirements += NsOnCheckRequirements;
		}

		/// <summary>
		/// Anyone not logged in as system admin is "User"; a system admin is "User" only when the
		/// active account has a SiteID above zero and the request has a non-empty Impersonating
		/// query value, and "Admin" otherwise, including when any of these lookups throws.
		/// </summary>
		public static string GetUserTypeFunc()
		{
			if (!Authentication.SystemAdminLoggedIn)
			{
				return "User";
			}
			try
			{
				return Authentication.ActiveAccount.SiteID > 0 && !string.IsNullOrEmpty(HttpContext.Current.Request.QueryString["Impersonating"]) ? "User" : "Admin";
			}
			catch
			{
				// not logged in, no context, etc
				return "Admin";
			}
		}

		/// <summary>
		/// Names are trimmed and matched ignoring case, and unknown names are ignored. The first
		/// unmet requirement returns false, except ALLOWSKINOVERRIDE, which only sets the value
		/// returned when nothing else fails; an empty array yields true.
		/// </summary>
		public static bool NsOnCheckRequirements(string[] requirements)
		{
			var allowSkin = true;

			foreach (var req in requirements)
			{
				var site = ConfigSiteSettings.GetOne(Authentication.ActiveAccount.SiteID);

				switch (req.ToUpperInvariant().Trim())
				{
					case "ENTERPRISE":
						// Passes for the Enterprise edition and also for a free licence.
						if (LicensingHelper.Edition != EvbeDex.Common.Licensing.Models.EditionType.Enterprise && !LicensingHelper.IsFree)
						{
							return false;
						}
						break;
					case "SITEADMIN":
						if (Authentication.ActiveAccount.SecurityLevel != AuthenticationSecurityLevel.DomainAdmin)
						{
							return false;
						}
						break;
					case "ALLOWSKINOVERRIDE":
						// Domain admins follow the application-wide setting; other accounts follow
						// their site's per-user setting, found by looking the site up by name.
						if (Authentication.ActiveAccount.SecurityLevel == AuthenticationSecurityLevel.DomainAdmin)
						{
							allowSkin = AppConfigFile.Settings.AllowSkinOverrideBySite;
						}
						else
						{
							allowSkin = ConfigSite.GetOneByName(ConfigSite.GetOne(Authentication.ActiveAccount.SiteID).Name).GetSiteSettings().AllowSkinOverrideByUser;
						}
						break;
					case "ALLOWSMTPOVERRIDE":
						if (!AppConfigFile.Settings.AllowSiteSmtpOverride)
						{
							return false;
						}
						break;
					case "LOGSENABLED":
						if (!site.LogFileEnabled)
						{
							return false;
						}
						break;
					case "SEOENABLED":
						if (!site.SeoEnabled)
						{
							return false;
						}
						break;
					case "TUNINGENABLED":
						// A missing tuning flag counts as disabled.
						if (!site.siteTuning.enabled.GetValueOrDefault())
						{
							return false;
						}
						break;
					case "BASESITEURL":
						if (site.DomainUrl.IsNullOrEmpty())
						{
							return false;
						}
						break;
				}
			}

			return allowSkin;
		}
	}
}
