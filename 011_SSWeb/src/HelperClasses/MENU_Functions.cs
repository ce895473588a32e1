/*
 * Configures ComponentArt Menu controls and fills them with items for the web UI's navigation
 * bars, button-bar action menus and right-click context menus. A Setup method styles a menu and
 * registers the "Top" and "Item" looks first. The Add helpers then create items that refer to
 * those looks and attach them either to the menu root or to a parent item. The XML-driven
 * Build*Menu methods load a cached menu definition, replace "@"-prefixed labels with resource
 * strings, then walk the tree to hide items whose Requires attribute fails the license and account
 * checks and to expand report placeholders into real report entries. The action and popup builders
 * clear the menu and add fixed items whose IDs or client-side commands identify the chosen action.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Reflection;
using System.Web;
using ComponentArt.Web.UI;
using RalveLia.Config;
using RalveLia.Config.V3;
using EvbeDex.Web;
using SSWeb.HelperClasses.Licensing;
using WebPath=EvbeDex.Web.WebPath;
using ResourceManager=EvbeDex.Common.ResourceManager;

namespace SSWeb.HelperClasses
{
	/// <summary>
	/// Holds only static helpers; the private constructor keeps it from being instantiated.
	/// </summary>
	public class MENU_Functions
	{
		// Group CSS Classes
		protected const string CLASS_TOP_GROUP = "topmenugroup";
		protected const string CLASS_TOP_GROUP_OVER = "topmenugroupover";
		protected const string CLASS_MENU_BREAK = "menubreak";
		protected const string CLASS_MENU_BREAK_DARK = "menubreakdark";
		protected const string CLASS_MENU_GROUP = "menugroup";
		protected const string CLASS_MENU_ITEM = "menuitem";
		protected const string CLASS_MENU_ITEM_OVER = "menuitemover";

		private MENU_Functions() {}

		/// <summary>
		/// Styles a vertical navigation menu that expands after 200 ms and collapses with no
		/// animation. It also adds the "Item" look that AddMenuItemNoResource assigns through
		/// LookId, so it must run before items are added.
		/// </summary>
		public static void SetupMenu(Menu menu)
		{
			menu.BaseUrl = WebPath.VirtualAppPath;
			menu.ClientScriptLocation = WebPath.VirtualAppPathNS + "/aspnet_client/componentart_webui_client/";
			menu.ExpandDelay = 200;
			menu.CollapseDelay = 200;
			menu.CollapseDuration = 0;
			menu.CollapseSlide = SlideType.None;
			menu.CollapseTransition = TransitionType.None;
			menu.Orientation = GroupOrientation.Vertical;
			menu.DefaultGroupCssClass = CLASS_MENU_GROUP;
			menu.DefaultItemLook.CssClass = CLASS_MENU_ITEM;
			menu.DefaultItemLook.HoverCssClass = CLASS_MENU_ITEM_OVER;
			menu.CssClass = CLASS_TOP_GROUP;
			menu.TopGroupItemSpacing = 0;
			menu.DefaultItemLookId = "Default";
			ItemLook look=new ItemLook();
			look.LookId="Item";
			look.CssClass=CLASS_MENU_ITEM;
			look.HoverCssClass=CLASS_MENU_ITEM_OVER;
			look.ActiveCssClass=CLASS_MENU_ITEM_OVER;
			look.LabelPaddingLeft=10;
			look.LabelPaddingRight=10;
			menu.ItemLooks.Add(look);
		}
		/// <summary>
		/// Styles a horizontal menu that opens as a context menu for a control, with a 200 ms
		/// drop-out collapse, and registers both the "Top" look (the default) and the "Item" look.
		/// </summary>
		public static void SetupMenuContext(Menu menu)
		{
			menu.BaseUrl = WebPath.VirtualAppPath;
			menu.ClientScriptLocation = WebPath.VirtualAppPathNS + "/aspnet_client/componentart_webui_client/";
			menu.CollapseDelay = 200;
			menu.CollapseDuration = 200;
			menu.CollapseSlide = SlideType.None;
			menu.CollapseTransition = TransitionType.DropOut;
			menu.Orientation = GroupOrientation.Horizontal;
			menu.DefaultGroupCssClass = CLASS_MENU_GROUP;
			menu.DefaultItemLook.CssClass = CLASS_MENU_ITEM;
			menu.DefaultItemLook.HoverCssClass = CLASS_MENU_ITEM_OVER;
			menu.CssClass = CLASS_TOP_GROUP;
			menu.DefaultItemLookId = "Top";
			menu.ContextMenu = ContextMenuType.ControlContextMenu;
			menu.ContextControlId = "dummy";
			menu.CssClass = "contextmenu";
			ItemLook look;
			look=new ItemLook();
			look.LookId="Top";
			look.CssClass=CLASS_MENU_ITEM;
			look.HoverCssClass=CLASS_MENU_ITEM_OVER;
			menu.ItemLooks.Add(look);
			look=new ItemLook();
			look.LookId="Item";
			look.CssClass=CLASS_MENU_ITEM;
			look.HoverCssClass=CLASS_MENU_ITEM_OVER;
			look.ActiveCssClass=CLASS_MENU_ITEM_OVER;
			look.LabelPaddingLeft=10;
			look.LabelPaddingRight=10;
			menu.ItemLooks.Add(look);
		}

		/// <summary>
		/// Like SetupMenu but with a 100 ms expand delay and the data-grid button-bar class on the
		/// menu; the action menus below use it.
		/// </summary>
		public static void SetupMenuButtonBar(Menu menu)
		{
			menu.BaseUrl = WebPath.VirtualAppPath;
			menu.ClientScriptLocation = WebPath.VirtualAppPathNS + "/aspnet_client/componentart_webui_client/";
			menu.ExpandDelay = 100;
			menu.CollapseDelay = 200;
			menu.CollapseDuration = 0;
			menu.CollapseSlide = SlideType.None;
			menu.CollapseTransition = TransitionType.None;
			menu.Orientation = GroupOrientation.Vertical;
			menu.DefaultGroupCssClass = CLASS_MENU_GROUP;
			menu.DefaultItemLook.CssClass = CLASS_MENU_ITEM;
			menu.DefaultItemLook.HoverCssClass = CLASS_MENU_ITEM_OVER;
			menu.CssClass = "datagridbuttonbarlink";
			menu.TopGroupItemSpacing = 0;
			ItemLook look;
			look=new ItemLook();
			look.LookId="Top";
			look.CssClass=CLASS_MENU_ITEM;
			look.HoverCssClass=CLASS_MENU_ITEM_OVER;
			menu.ItemLooks.Add(look);
			look=new ItemLook();
			look.LookId="Item";
			look.CssClass=CLASS_MENU_ITEM;
			look.HoverCssClass=CLASS_MENU_ITEM_OVER;
			look.ActiveCssClass=CLASS_MENU_ITEM_OVER;
			look.LabelPaddingLeft=10;
			look.LabelPaddingRight=10;
			menu.ItemLooks.Add(look);
		}
		/// <summary>
		/// Passes false for dark.
		/// </summary>
		public static void AddMenuBreak(Menu menu, MenuItem newGroup)
		{
			AddMenuBreak(menu,newGroup,false);
		}
		/// <summary>
		/// A break is an empty item added to newGroup's children, or to the menu root when newGroup
		/// is null.
		/// </summary>
		public static void AddMenuBreak(Menu menu, MenuItem newGroup,bool dark)
		{
			if (dark)
			{
				MenuItem mb = new MenuItem();
				if (newGroup == null)
					menu.Items.Add(mb);
				else
					newGroup.Items.Add(mb);
				mb.CssClass = dark ? CLASS_MENU_BREAK_DARK : CLASS_MENU_BREAK;
				mb.Look.CssClass = mb.CssClass;
				mb.Look.HoverCssClass = mb.CssClass;
				mb.Look.ActiveCssClass = mb.CssClass;
				// Giving the normal, hover and active states the same class and disabling the item
				// keeps the break from highlighting or being selected.
				mb.Enabled = false;
			}
		}

		/// <summary>
		/// Builds a top item and then swaps its class to CLASS_MENU_GROUP, keeping the top-group
		/// hover and active classes.
		/// </summary>
		public static MenuItem AddTopMenuGroup(Menu menu, string labelID, string imagePath, string url)
		{
			MenuItem retval;
			retval = AddTopMenuItem(menu, labelID, imagePath, url);
			retval.CssClass = CLASS_MENU_GROUP;
			return retval;
		}
		/// <summary>
		/// labelID is a resource key, and an empty string means "not given", so none of the three
		/// string arguments may be null. With both a label and an image, the image becomes a left
		/// icon beside the localized text; with only one of them, the item shows just text or just
		/// an image. Example: ("MENU_Help", "", "") yields a text-only item with no link.
		/// </summary>
		public static MenuItem AddTopMenuItem(Menu menu, string labelID, string imagePath, string url)
		{
			MenuItem retval = new MenuItem();
			menu.Items.Add(retval);
			retval.CssClass = CLASS_TOP_GROUP;
			retval.Look.HoverCssClass = CLASS_TOP_GROUP_OVER;
			retval.Look.ActiveCssClass = CLASS_TOP_GROUP_OVER;
			retval.TextWrap = false;
			
			if (labelID.Length > 0 && imagePath.Length > 0)
			{
				retval.Text = ResourceManager.GetGlobalResourceString(labelID);
				retval.Look.LeftIconUrl = imagePath;
			}
			else
			{
				if (labelID.Length > 0)
					retval.Text = ResourceManager.GetGlobalResourceString(labelID);
				if (imagePath.Length > 0)
					retval.Look.ImageUrl = imagePath;
			}
			if (url.Length > 0)
				retval.NavigateUrl = url;
			return retval;
		}

		/// <summary>
		/// Resolves labelID through the global resources and delegates to AddMenuItemNoResource,
		/// which uses the text as given.
		/// </summary>
		public static MenuItem AddMenuItem(Menu menu, MenuItem parentGroup, string labelID, string url)
		{
			return AddMenuItemNoResource(menu, parentGroup, ResourceManager.GetGlobalResourceString(labelID),url);
		}
		/// <summary>
		/// Adds a non-wrapping item with the "Item" look under parentGroup, or at the root when
		/// parentGroup is null. An empty label or url leaves Text or NavigateUrl unset.
		/// </summary>
		public static MenuItem AddMenuItemNoResource(Menu menu, MenuItem parentGroup, string labelID, string url)
		{
			MenuItem retval = new MenuItem();
			if (parentGroup == null)
				menu.Items.Add(retval);
			else
				parentGroup.Items.Add(retval);
			retval.TextWrap = false;
			retval.CssClass = CLASS_MENU_ITEM;
			retval.LookId = "Item";
			if (labelID.Length > 0)
				retval.Text = labelID;
			if (url.Length > 0)
				retval.NavigateUrl=url;
			return retval;
		}

		/// <summary>
		/// The break goes to the same parent as the item, right after it.
		/// </summary>
		public static MenuItem AddMenuItemWithBreak(Menu menu, MenuItem parentGroup, string labelID, string url)
		{
			MenuItem retval = AddMenuItem(menu, parentGroup, labelID, url);
			AddMenuBreak(menu, parentGroup);
			return retval;
		}
		public static MenuItem AddMenuItemWithBreakNoResource(Menu menu, MenuItem parentGroup, string labelID, string url)
		{
			MenuItem retval = AddMenuItemNoResource(menu, parentGroup, labelID, url);
			AddMenuBreak(menu, parentGroup);
			return retval;
		}

		/// <summary>
		/// Emits the DoNav and DoNavPop JavaScript helpers that the popup menus' ClientSideCommand
		/// strings call. DoNavPop opens or reuses the window with the given name and focuses it.
		/// </summary>
		public static void NavShortcutFunction(CustomPage thePage)
		{
			thePage.RegisterClientScriptBlock("NavShortcut","\r\n\t\t\t\t<script language=\"javascript\">\r\n\t\t\t\t<!--\r\n\t\t\t\t\tfunction DoNav(newpath)\r\n\t\t\t\t\t{\r\n\t\t\t\t\t\twindow.location.href = newpath;\r\n\t\t\t\t\t}\r\n\t\t\t\t\tfunction DoNavPop(newpath, windowname)\r\n\t\t\t\t\t{\r\n\t\t\t\t\t\tmyWindow = window.open(newpath, windowname);\r\n\t\t\t\t\t\tmyWindow.focus();\r\n\t\t\t\t\t}\r\n\t\t\t\t//-->\r\n\t\t\t\t</script>\r\n\t\t\t\t");
		}

		/// <summary>
		/// Rebuilds a button-bar menu from scratch: one "Actions" drop-down whose children post
		/// back when chosen, so the page can act on the selected item's ID.
		/// </summary>
		public static void BuildSiteActionMenu(Menu menu, CustomPage thePage, string pagename)
		{
			MenuItem mi;
			MenuItem topActions = null;
			string VPath = WebPath.VirtualAppPath;
			MENU_Functions.SetupMenuButtonBar(menu);
			menu.Items.Clear();
			mi = MENU_Functions.AddMenuItemWithBreak(menu, topActions, "@ActionsCap","");
			mi.Look.LeftIconUrl = Global.SelectedSkinVPath + "Images/Icons/DropMenu.gif";
			mi.Look.RightIconUrl = Global.SelectedSkinVPath + "Images/Misc/ContextMenu.gif";
			mi.Look.LabelPaddingLeft = 1;
			mi.Look.LabelPaddingRight = 0;
			mi.TextWrap = false;
			mi.ID = "Actions";
			mi.Look.CssClass = "datagridbuttonbarlink";
			mi.Look.HoverCssClass = "datagridbuttonbarlinkhover";
			mi.Look.ActiveCssClass = "datagridbuttonbarlinkhover";
			// The drop-down head itself does not post back; only its children do.
			mi.AutoPostBackOnSelect = false;
			// Later items are added under this head instead of the menu root.
			topActions = mi;

			mi = MENU_Functions.AddMenuItemWithBreak(menu, topActions, "MENU_SiteDiagnostics", "");
			mi.ID = "Diagnostics";
			mi.TextWrap = false;
			mi.AutoPostBackOnSelect = true;

			// Reprocess Site
			mi = MENU_Functions.AddMenuItemWithBreak(menu, topActions, "MENU_ReprocessSite", "");
			mi.ID = "ReprocessSite";
			mi.TextWrap = false;
			mi.AutoPostBackOnSelect = true;

			// Reimport Site
			mi = MENU_Functions.AddMenuItemWithBreak(menu, topActions, "MENU_ReimportSite", "");
			mi.ID = "ReimportSite";
			mi.TextWrap = false;
			mi.AutoPostBackOnSelect = true;

			// Moving a site is offered only with the Enterprise functionality key.
			if (Licensing.Licensing.Functionality == FunctionalityKeyType.Enterprise)
			{
				// Move Site
				mi = MENU_Functions.AddMenuItemWithBreak(menu, topActions, "MENU_MoveSite", "");
				mi.ID = "MoveSite";
				mi.TextWrap = false;
				mi.AutoPostBackOnSelect = true;
			}
		}

		/// <summary>
		/// Same layout as BuildSiteActionMenu but for a server, with a restart action and no
		/// license check.
		/// </summary>
		public static void BuildServerActionMenu(Menu menu, CustomPage thePage, string pagename)
		{
			MenuItem mi;
			MenuItem topActions = null;
			string VPath = WebPath.VirtualAppPath;
			MENU_Functions.SetupMenuButtonBar(menu);
			menu.Items.Clear();
			mi = MENU_Functions.AddMenuItemWithBreak(menu, topActions, "@ActionsCap","");
			mi.Look.LeftIconUrl = Global.SelectedSkinVPath + "Images/Icons/DropMenu.gif";
			mi.Look.RightIconUrl = Global.SelectedSkinVPath + "Images/Misc/ContextMenu.gif";
			mi.Look.LabelPaddingLeft = 1;
			mi.Look.LabelPaddingRight = 0;
			mi.TextWrap = false;
			mi.ID = "Actions";
			mi.Look.CssClass = "datagridbuttonbarlink";
			mi.Look.HoverCssClass = "datagridbuttonbarlinkhover";
			mi.Look.ActiveCssClass = "datagridbuttonbarlinkhover";
			mi.AutoPostBackOnSelect = false;
			topActions = mi;

			mi = MENU_Functions.AddMenuItemWithBreak(menu, topActions, "MENU_ServerDiagnostics", "");
			mi.ID = "Diagnostics";
			mi.TextWrap = false;
			mi.AutoPostBackOnSelect = true;

			// Reprocess Server
			mi = MENU_Functions.AddMenuItemWithBreak(menu, topActions, "MENU_ReprocessServer", "");
			mi.ID = "ReprocessServer";
			mi.TextWrap = false;
			mi.AutoPostBackOnSelect = true;

			// Reimport Server
			mi = MENU_Functions.AddMenuItemWithBreak(menu, topActions, "MENU_ReimportServer", "");
			mi.ID = "ReimportServer";
			mi.TextWrap = false;
			mi.AutoPostBackOnSelect = true;

			// Restart Server
			mi = MENU_Functions.AddMenuItemWithBreak(menu, topActions, "MENU_RestartServer", "");
			mi.ID = "RestartServer";
			mi.TextWrap = false;
			mi.AutoPostBackOnSelect = true;
		}

		/// <summary>
		/// Builds the server context menu. The commands are JavaScript evaluated in the browser,
		/// where ServerID must be defined when an item is clicked.
		/// </summary>
		public static void BuildServerPopupMenu(Menu menu, CustomPage thePage, string pagename)
		{
			MenuItem mi;
			MenuItem topActions = null;
			string VPath = WebPath.VirtualAppPath;
			MENU_Functions.SetupMenuContext(menu);
			menu.Items.Clear();
			NavShortcutFunction(thePage);
			if (pagename.IndexOf("?") == -1)
				pagename += "?";
			else
				pagename += "&";
			
			mi = MENU_Functions.AddMenuItemWithBreak(menu, topActions, "MENU_ServerSetup","");
			mi.ClientSideCommand = "DoNav('frmServer.aspx?ServerID='+ServerID)";
			mi.ID = "SMSiteInfo";
			mi.TextWrap = false;
			

			// Passing null adds this item at the menu root, the same place as topActions, which
			// stays null in this method.
			mi = MENU_Functions.AddMenuItem(menu, null, "MENU_ServerInfo","");
			mi.ClientSideCommand = "DoNav('frmServerStatus.aspx?ServerID='+ServerID)";
			mi.TextWrap = false;
		}

		/// <summary>
		/// Builds the site context menu; each command appends the browser-side SiteID value to the
		/// target URL.
		/// </summary>
		public static void BuildSitePopupMenu(Menu menu, CustomPage thePage, string pagename)
		{
			MenuItem mi;
			MenuItem topActions = null;
			string VPath = WebPath.VirtualAppPath;
			MENU_Functions.SetupMenuContext(menu);
			menu.Items.Clear();
			NavShortcutFunction(thePage);
			if (pagename.IndexOf("?") == -1)
				pagename += "?";
			else
				pagename += "&";

			mi = MENU_Functions.AddMenuItem(menu, null, "MENU_SiteInfo","");
			mi.ClientSideCommand = "DoNav('frmSiteStatus.aspx?SiteID='+SiteID)";
			mi.TextWrap = false;
			
			mi = MENU_Functions.AddMenuItemWithBreak(menu, topActions, "MENU_SiteSetup","");
			mi.ClientSideCommand = "DoNav('frmSite.aspx?SiteID='+SiteID)";
			mi.ID = "SMSiteInfo";
			mi.TextWrap = false;
			// Dark breaks separate the setup, administration and move groups.
			MENU_Functions.AddMenuBreak(menu, null,true);

			mi = MENU_Functions.AddMenuItemWithBreak(menu, topActions, "MENU_UserAdmin", "");
			// The single quotes inside the format string close and reopen the JavaScript literal.
			// Example: with VirtualAppPath "/app/", the command becomes
			// DoNavPop('/app/Default.aspx?SiteID='+SiteID+'&page=frmUsers.aspx', 'client'), so
			// every pop-up entry here opens in the same named window.
			string url = string.Format("{0}Default.aspx?SiteID='+SiteID+'&page=frmUsers.aspx",WebPath.VirtualAppPath);
			mi.ClientSideCommand = "DoNavPop('" + url + "', 'client')";
			mi.ID = "SMUserAdmin";
			mi.TextWrap = false;

			// E-mail report settings appear with Enterprise functionality or when the license
			// covers exactly one site.
			if (Licensing.Licensing.Functionality == FunctionalityKeyType.Enterprise || Licensing.Licensing.ProductLicense.SiteLicenses == 1)
			{
				mi = MENU_Functions.AddMenuItemWithBreak(menu, topActions, "MENU_EmailReportSettings", "");
				url = string.Format("{0}Default.aspx?SiteID='+SiteID+'&page=frmEmailReportSettings.aspx",WebPath.VirtualAppPath);
				mi.ClientSideCommand = "DoNavPop('" + url + "', 'client')";
				mi.ID = "SMUserAdmin";
				mi.TextWrap = false;
			}

			mi = MENU_Functions.AddMenuItemWithBreak(menu, topActions, "MENU_ImportSettings", "");
			url = string.Format("{0}Default.aspx?SiteID='+SiteID+'&page=frmImportSettings.aspx",WebPath.VirtualAppPath);
			mi.ClientSideCommand = "DoNavPop('" + url + "', 'client')";
			mi.ID = "SMUserAdmin";
			mi.TextWrap = false;

			MENU_Functions.AddMenuBreak(menu, null,true);
			if (Licensing.Licensing.Functionality == FunctionalityKeyType.Enterprise)
			{
				mi = MENU_Functions.AddMenuItemWithBreak(menu, topActions, "MENU_MoveSite","");
				mi.ClientSideCommand = "DoNav('frmMoveSite.aspx?SiteID='+SiteID)";
				mi.ID = "SMMoveSite";
				mi.TextWrap = false;
			}
				
		}

		/// <summary>
		/// Loads the admin menu definition, applying SetupMenu before LoadXml, then localizes and
		/// filters the items. Localizing must come first because report entries build their URL
		/// from the item's final Text.
		/// </summary>
		public static void BuildAdminMenu(Menu WinXpMenu, CustomPage page)
		{
			// Check if user is trying to sign in through here to prevent redirect loop
			if (Authentication.ActiveAccount == null)
				HttpContext.Current.Response.Redirect(WebPath.VirtualAppPathNS + "/login.aspx");

			// The virtual file path and 120 are passed to the cache helper.
			string xml = EvbeDex.Web.CacheHelper.GetTextFileVirtual(WebPath.VirtualAppPath + "config/MenuAdmin.xml", 120);
			SetupMenu(WinXpMenu);
			WinXpMenu.LoadXml(xml);
			WinXpMenu.ImagesBaseUrl = Global.SelectedSkinVPath;

			LocalizeItems(WinXpMenu.Items);
			HideNonPermissionedTreeItems(WinXpMenu.Items, Authentication.ActiveAccount, page);
		}
		/// <summary>
		/// Same pipeline as BuildAdminMenu, using the client menu file.
		/// </summary>
		public static void BuildUserMenu(Menu WinXpMenu, CustomPage page)
		{
			// Check if user is trying to sign in through here to prevent redirect loop
			if (Authentication.ActiveAccount == null)
				HttpContext.Current.Response.Redirect(WebPath.VirtualAppPathNS + "/login.aspx");

			string xml = EvbeDex.Web.CacheHelper.GetTextFileVirtual(WebPath.VirtualAppPath + "Config/MenuClient.xml", 120);
			SetupMenu(WinXpMenu);
			WinXpMenu.LoadXml(xml);
			WinXpMenu.ImagesBaseUrl = Global.SelectedSkinVPath;

			LocalizeItems(WinXpMenu.Items);
			HideNonPermissionedTreeItems(WinXpMenu.Items, Authentication.ActiveAccount, page);
		}
		/// <summary>
		/// Same pipeline with the help menu file, but without the account check.
		/// </summary>
		public static void BuildHelpMenu(Menu WinXpMenu, CustomPage page)
		{
			string xml = EvbeDex.Web.CacheHelper.GetTextFileVirtual(WebPath.VirtualAppPath + "config/MenuHelp.xml", 120);
			SetupMenu(WinXpMenu);
			WinXpMenu.LoadXml(xml);
			WinXpMenu.ImagesBaseUrl = Global.SelectedSkinVPath;

			LocalizeItems(WinXpMenu.Items);
			HideNonPermissionedTreeItems(WinXpMenu.Items, Authentication.ActiveAccount, page);

		}

		/// <summary>
		/// Walks one level of items, sets visibility from each item's Requires attribute, wires
		/// client-side commands for the known help and about IDs, and recurses into children.
		/// Hidden items are still processed. The placeholder variables are local to each call, so a
		/// placeholder is expanded by the call that handles its own collection. Expansion runs
		/// after the loop, so the collection is not changed while it is being enumerated.
		/// </summary>
		private static void HideNonPermissionedTreeItems(MenuItemCollection items, Authentication agent, CustomPage page)
		{
			MenuItem standardReports = null;
			MenuItem customReports = null;

			foreach (MenuItem mi in items)
			{
				string reqs;
				// Determine if the user is allowed to view this item
				reqs = mi.Attributes["Requires"];
				// Visibility is recomputed for every item, so an item with no Requires attribute
				// becomes visible.
				mi.Visible = hasPermissions(reqs, agent);

				switch (mi.ID)
				{
					case "StandardReports":
						standardReports = mi;
						break;
					case "CustomReports":
						customReports = mi;
						break;
					case "HelpForThisPage":
						// The page's help id is URL-encoded before it is appended to the help URL.
						mi.ClientSideCommand = "BringUpHelp('" + Utility.UtilityFunctions.GetHelpUrl() + "&page=" + HttpUtility.UrlEncode(page.ExtraHelpId) + "')";
						mi.AutoPostBackOnSelect = false;
						break;
					case "HelpTopics":
						mi.ClientSideCommand = "BringUpHelp('" + Utility.UtilityFunctions.GetHelpUrl() + "')";
						mi.AutoPostBackOnSelect = false;
						break;
					case "GettingStarted":
						mi.ClientSideCommand = "BringUpHelp('" + WebPath.VirtualAppPath + "GettingStarted.htm')";
						mi.AutoPostBackOnSelect = false;
						break;
					case "AboutSmarterTicket":
						mi.ClientSideCommand = "BringUpAbout('" + WebPath.VirtualAppPath + "About/About.aspx')";
						mi.AutoPostBackOnSelect = false;
						break;
					case "EvbeDexWebSite":
						// The program marker carries the three-part version from VersionForHelp.
						mi.ClientSideCommand = "BringUpWindow_SSVersion('http://www.vendor.example/default.aspx?_prg=SS" + VersionForHelp() + "&_camp=2')";
						mi.AutoPostBackOnSelect = false;
						break;
					case "OrderNow":
						mi.ClientSideCommand = "BringUpHelp('http://www.vendor.example/Products/stats/Default.aspx?op=ordernow&_prg=SS" + VersionForHelp() + "&_camp=2')";
						mi.AutoPostBackOnSelect = false;
						break;

				}

				// Items that carry a non-empty ReportType attribute link to the report viewer with
				// that type and their URL-encoded text.
				if (mi.Attributes["ReportType"] != null && mi.Attributes["ReportType"] != "")
					mi.NavigateUrl = String.Format("~/Client/frmViewReports.aspx?ReportType={1}&subReportName={2}",WebPath.VirtualAppPath, mi.Attributes["ReportType"], HttpUtility.UrlEncode(mi.Text));

				if (mi.Items.Count > 0)
					HideNonPermissionedTreeItems(mi.Items, agent, page);
			}

			// Standard report list
			int cPos = 0;
			// Standard report entries replace the placeholder in its parent, in sorted ID order.
			// Example: IDs "Visits" and "Browsers" are inserted at positions 0 and 1 as
			// "Browsers", "Visits", ahead of the parent's other children.
			if (standardReports != null)
			{
				// Sorts a copy of the report IDs (the keys of ReportConfig.StandardReports).
				string[] standardReportIDs = new List<string>(Global.ReportConfig.StandardReports.Keys).ToArray();
				Array.Sort(standardReportIDs);
				foreach(string id in standardReportIDs)
				{
					StandardReport sr = Global.ReportConfig.GetStandardReport(id);
					MenuItem mi = new MenuItem();
					mi.Text = ResourceManager.GetGlobalResourceString(sr.TitleResourceName);
					mi.Attributes["ReportType"] = "Standard";
					string nav = String.Format("~/Client/frmViewReports.aspx?Custom=False&ReportType=Standard&subReportName={0}", HttpUtility.UrlEncode(sr.ReportID));
					mi.NavigateUrl = nav;
					standardReports.ParentItem.Items.Insert(cPos, mi);
					cPos++;
				}

				// The placeholder is removed only when at least one report was inserted; otherwise
				// it stays as a label saying none are defined.
				if (cPos > 0)
					standardReports.ParentItem.Items.Remove(standardReports);
				else
					standardReports.Text = "[None Defined]";
			}
			// Custom report list
			if (customReports != null)
			{
				cPos = 0;
				// Custom reports come from the active account's configuration for its site, with
				// the impersonation state passed along.
				ConfigUser user = ConfigUser.GetOne(Authentication.ActiveAccount.SiteID, Authentication.ActiveAccount.Username, Authentication.IsImpersonating);
				foreach(CustomReport cr in user.CustomReports)
				{
					MenuItem mi = new MenuItem();
					mi.Text = cr.name;
					mi.Attributes["ReportType"] = "Custom";
					string nav = String.Format("~/Client/frmViewReports.aspx?ReportType=Custom&ReportID={0}", HttpUtility.UrlEncode(cr.guid));
					mi.NavigateUrl = nav;
					// Unlike standard reports, these are appended after the parent's existing
					// children.
					customReports.ParentItem.Items.Add(mi);
					cPos++;
				}

				if (cPos > 0)
					customReports.ParentItem.Items.Remove(customReports);
				else
					customReports.Text = "[No custom reports available]";
			}
		}

		/// <summary>
		/// Returns the first three parts of the executing assembly's version, for example "3.2.1"
		/// for version 3.2.1.0.
		/// </summary>
		public static string VersionForHelp()
		{
			return Assembly.GetExecutingAssembly().GetName(false).Version.ToString(3);
		}

		private static void LocalizeItems(MenuItemCollection items)
		{
			foreach (MenuItem mi in items)
			{
				// Localize
				if (mi.Text.StartsWith("@") && mi.Text.Length > 1)
					mi.Text = ResourceManager.GetGlobalResourceString(mi.Text.Substring(1));
				mi.TextWrap = false;

				// Woohoo recursion!
				if (mi.Items.Count > 0)
					LocalizeItems(mi.Items);
			}
		}

		/// <summary>
		/// Treats req as a comma-separated list of requirements that must all pass; the first
		/// failing one returns false. A null or empty list, and any unrecognized token, allow the
		/// item. Tokens are upper-cased, so case doesn't matter, but they are not trimmed: "ENT,
		/// ADMIN" checks "ENT" and ignores " ADMIN". Example: "ENT,SITEADMIN" needs an activated
		/// Enterprise license and either impersonation or a system administrator.
		/// </summary>
		private static bool hasPermissions(string req, Authentication agent)
		{
			if (req != null && req.Length > 0)
			{
				foreach (string str in req.ToUpper().Split(','))
				{
					switch (str.ToUpper())
					{
						case "FREEVERSION":		// indicates only shown on Non Licensed Version
							if (Licensing.Licensing.IsLicenseActivated)
								return false;
							break;
						case "MARKETINGPRIVILEDGES":
							if (!AppConfigFile.Settings.AllowMarketing)
								return false;
							break;
						case "PRIMARYSITEADMIN":
							// Without impersonation, the signed-in user must be a system
							// administrator whose first flag is set.
							if (!Authentication.IsImpersonating && (Authentication.AuthenticatedUser.SecurityLevel != AuthenticationSecurityLevel.SystemAdmin || !Authentication.AuthenticatedUser.Flags[0]))
								return false;
							break;
						case "SITEADMIN":
							if (!Authentication.IsImpersonating && (Authentication.AuthenticatedUser.SecurityLevel != AuthenticationSecurityLevel.SystemAdmin))
								return false;
							break;
						case "PROORFREE":		// Pro or Free
							// Hidden when an activated license has Enterprise functionality.
							if (Licensing.Licensing.IsLicenseActivated && Licensing.Licensing.Functionality == FunctionalityKeyType.Enterprise)
								return false;
							break;
						case "ENT":		// Enterprise Functionality
							if (!Licensing.Licensing.IsLicenseActivated || Licensing.Licensing.Functionality != FunctionalityKeyType.Enterprise)
								return false;
							break;
						case "ENTORFREE":		// Enterprise Functionality or Site Only License
							if (Licensing.Licensing.Functionality != FunctionalityKeyType.Enterprise && Licensing.Licensing.ProductLicense.SiteLicenses != 1)
								return false;
							break;
						case "ADMIN":		// System Admin (Admin Context)
							// Requires a signed-in system administrator and a request path
							// containing "/admin/", compared case-insensitively.
							if (!Authentication.SystemAdminLoggedIn || HttpContext.Current.Request.Url.AbsolutePath.ToLower(CultureInfo.InvariantCulture).IndexOf("/admin/") == -1)
								return false;
							break;
						case "ACTIVATED":		// Activated License
							if (!Licensing.Licensing.IsLicenseActivated)
								return false;
							break;
						case "EXPORTING":
							// Needs the active account's second flag.
							if (!Authentication.ActiveAccount.Flags[1])
								return false;
							break;
					}
				}
			}
			return true;
		}
	}
}
