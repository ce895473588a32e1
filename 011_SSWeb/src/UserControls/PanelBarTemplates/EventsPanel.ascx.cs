/*
 * Builds a side-panel tree of event links and three folder buttons each time the control loads.
 * Page_Load adds the buttons to MBB and then builds EventsTV. A system administrator or
 * impersonator reached without an Impersonating query parameter gets a system-level branch.
 * Everyone else gets a user-level branch, plus a site-level branch when the site is accessible.
 * Each branch lists its categories and event groups, and default groups are created and saved when
 * a level has none. The folder location properties give the popup page address for adding,
 * renaming and deleting groups, with GetAddLevel marking new groups as system-level.
 */
using System;
using System.Web;
using System.Web.UI;
using EvbeDex.HyperControls;
using EvbeDex.Web;
using EvbeDex.Web.Controls;
using RalveLia;
using RalveLia.Config.Events;
using RalveLia.Config.Events.Base;
using RalveLia.Data.Events;
using RalveLia.Config.Remoting.Interfaces; using RalveLia.Config.Remoting.POCO;
using SSWeb.HelperClasses;

namespace SSWeb.UserControls.PanelBarTemplates
{

    /// <summary>
    /// Events panel template.
    /// </summary>
    public partial class EventsPanel : SmarterPanelItem
    {
        #region Public Properties

        /// <summary>
        /// Sends the current url path to the add dialog web page
        /// </summary>
        public string AddFolderLocation
        {
            // Appends ?level=system only when GetAddLevel allows it; otherwise this is the same
            // bare address the rename and delete properties return.
            get { return (WebPath.VirtualAppPath + "UserControls/Popups/frmEventGroup.aspx") + GetAddLevel(); }
        }

        /// <summary>
        /// Sends the current url path to the edit dialog web page
        /// </summary>
        public string RenameFolderLocation
        {
            get { return (WebPath.VirtualAppPath + "UserControls/Popups/frmEventGroup.aspx"); }
        }

        /// <summary>
        /// Sends the current url path to the delete dialog web page
        /// </summary>
        public string DeleteFolderLocation
        {
            get { return (WebPath.VirtualAppPath + "UserControls/Popups/frmEventGroup.aspx"); }
        }

        #endregion

        #region Control Events

        /// <summary>
        /// Each step fills its own control from the designer part of this class: LoadMbb fills MBB
        /// and LoadNodes fills EventsTV.
        /// </summary>
        protected void Page_Load(object sender, EventArgs e)
        {
            LoadMbb();
            LoadNodes();
        }

        #endregion

        #region Public Methods

        /// <summary>
        /// Gets the query string that sets the level of a new event group
        /// </summary>
        public string GetAddLevel()
        {
            // Returns ?level=system only for a logged-in system administrator whose request has no
            // Impersonating query parameter. Any value of that parameter, even an empty one,
            // counts as present and yields an empty string.
            if (!Authentication.SystemAdminLoggedIn || Request.QueryString["Impersonating"] != null)
                return "";
            else
                return "?level=system";
        }
        #endregion

        #region Private Methods

        private void LoadNodes()
        {
            //new context menu
            var newContextMenu = new Telerik.Web.UI.RadTreeViewContextMenu();
            Attributes["name"] = "NormalContext";
            EventsTV.ContextMenus.Add(newContextMenu);

            newContextMenu.Items.Add(new Telerik.Web.UI.RadMenuItem(GlobalString("ButtonBar_NewFolder")));
            newContextMenu.Items.Add(new Telerik.Web.UI.RadMenuItem(GlobalStrings.Edit));
            newContextMenu.Items.Add(new Telerik.Web.UI.RadMenuItem(GlobalStrings.Delete));


            // The system branch needs two conditions: an administrator or impersonating session,
            // and no Impersonating query parameter. When the branch is built the method returns,
            // so that user sees no user or site branch. An impersonating request that carries the
            // parameter falls through to the user branch.
            if (Authentication.SystemAdminLoggedIn || Authentication.IsImpersonating)
            {
                if (Request.QueryString["Impersonating"] == null)
                {
                    AddNode(GlobalStrings.NewEvent, "newarticle.gif", false, WebPath.VirtualAppPath + "Alerts/frmAlert.aspx?level=system", EventsTV.Nodes);

                    var eventAttachments = AddNode(GlobalStrings.SystemEventAttachments, "servers.gif", false, "", EventsTV.Nodes);
                    eventAttachments.Expanded = true;
                    AddNode(GlobalStrings.AllEventAttachments, "allarticles.gif", false, WebPath.VirtualAppPath + "Alerts/frmAlerts.aspx?level=system", eventAttachments.Nodes);

                    // Each folder node is filled right after it is added, so children sit under
                    // the right parent and the order is All, By event group, By category.
                    var byEventGroup = AddNode(Strings.MENU.ByEventGroup, "folders.gif", false, "", eventAttachments.Nodes);
                    LoadSystemEventGroups(byEventGroup);
                    var byCategory = AddNode(Strings.MENU.ByCategory, "categories.gif", false, "", eventAttachments.Nodes);
                    LoadSystemCategories(byCategory);
                    return;
                }
            }

            // Every URL in the user branch carries level=user except this new-event link, which
            // carries no level.
            AddNode(GlobalStrings.NewEvent, "newarticle.gif", false, WebPath.VirtualAppPath + "Alerts/frmAlert.aspx", EventsTV.Nodes);

            var userAttachments = AddNode(GlobalStrings.MyEventAttachments, "userGreen.gif", false, "", EventsTV.Nodes);
            userAttachments.Expanded = true;
            AddNode(GlobalStrings.AllEventAttachments, "allarticles.gif", false, WebPath.VirtualAppPath + "Alerts/frmAlerts.aspx?level=user", userAttachments.Nodes);

            var userByEventGroup = AddNode(Strings.MENU.ByEventGroup, "folders.gif", false, "", userAttachments.Nodes);
            LoadUsersEventGroups(userByEventGroup);
            var userByCategory = AddNode(Strings.MENU.ByCategory, "categories.gif", false, "", userAttachments.Nodes);
            LoadUsersCategories(userByCategory);

            // The site folder is added only when EventAccessHelper.IsSiteAccessible is true, and
            // unlike the user folder it is not expanded.
            if (EventAccessHelper.IsSiteAccessible)
            {
                var domainAttachments = AddNode(GlobalStrings.DomainEventAttachments, "domain.gif", false, "", EventsTV.Nodes);
                AddNode(GlobalStrings.AllEventAttachments, "allarticles.gif", false, WebPath.VirtualAppPath + "Alerts/frmAlerts.aspx?level=site", domainAttachments.Nodes);

                var siteByEventGroup = AddNode(Strings.MENU.ByEventGroup, "folders.gif", false, "", domainAttachments.Nodes);
                LoadSitesEventGroups(siteByEventGroup);
                var siteByCategory = AddNode(Strings.MENU.ByCategory, "categories.gif", false, "", domainAttachments.Nodes);
                LoadSitesCategories(siteByCategory);
            }
        }

        /// <summary>
        /// Builds an icon path under the page theme: theme Default and folder.gif give
        /// VirtualAppPath + "App_Themes/Default/Images/16x16/folder.gif".
        /// </summary>
        private string ImagePath(string image)
        {
            return WebPath.VirtualAppPath + "App_Themes/" + Page.Theme + "/Images/16x16/" + image;
        }

        /// <summary>
        /// Creates a node, appends it to parent and returns it so callers can add children under
        /// it. Every call here passes canEdit false, which stamps canEdit and canDelete attributes
        /// of "false" on the node. An empty path leaves NavigateUrl unset, so the node is not a
        /// link.
        /// </summary>
        private Telerik.Web.UI.RadTreeNode AddNode(string text, string image, bool canEdit, string path, Telerik.Web.UI.RadTreeNodeCollection parent)
        {
            Telerik.Web.UI.RadTreeNode node;
            node = new Telerik.Web.UI.RadTreeNode
                       {
                           Text = text,
                           ImageUrl = ImagePath(image)
                       };
            if (!canEdit)
            {
                node.Attributes["canEdit"] = "false";
                node.Attributes["canDelete"] = "false";
            }

            if (!String.IsNullOrEmpty(path))
                node.NavigateUrl = path;
            parent.Add(node);
            return node;
        }

        /// <summary>
        /// Each category becomes a node whose text is the localized category, whose value is the
        /// raw name and whose URL passes the raw name as bycat. For example, category X links to
        /// Alerts/frmAlerts.aspx?level=system&amp;bycat=X. Category nodes get the same "false"
        /// canEdit and canDelete attributes that AddNode sets.
        /// </summary>
        private void LoadSystemCategories(Telerik.Web.UI.RadTreeNode parent)
        {
            var categories = EventRoot.GetSystemEventCategories();

            foreach (var category in categories)
            {
                var node = new Telerik.Web.UI.RadTreeNode(GlobalString(category), category, WebPath.VirtualAppPath + "Alerts/frmAlerts.aspx?level=system&bycat=" + category)
                           {
                               ImageUrl = ImagePath("folder.gif")
                           };
                node.Attributes["canEdit"] = "false";
                node.Attributes["canDelete"] = "false";
                parent.Nodes.Add(node);
            }
        }

        /// <summary>
        /// Same as LoadSystemCategories but for the user's categories, with level=user in the URL.
        /// </summary>
        private void LoadUsersCategories(Telerik.Web.UI.RadTreeNode parent)
        {
            var categories = EventRoot.GetUserEventCategories();

            foreach (var category in categories)
            {
                var node = new Telerik.Web.UI.RadTreeNode(GlobalString(category), category, WebPath.VirtualAppPath + "Alerts/frmAlerts.aspx?level=user&bycat=" + category)
                           {
                               ImageUrl = ImagePath("folder.gif")
                           };
                node.Attributes["canEdit"] = "false";
                node.Attributes["canDelete"] = "false";
                parent.Nodes.Add(node);
            }
        }

        /// <summary>
        /// Same again for site categories, with level=site in the URL.
        /// </summary>
        private void LoadSitesCategories(Telerik.Web.UI.RadTreeNode parent)
        {

            var categories = EventRoot.GetSiteEventCategories();

            foreach (var category in categories)
            {
                var node = new Telerik.Web.UI.RadTreeNode(GlobalString(category), category, WebPath.VirtualAppPath + "Alerts/frmAlerts.aspx?level=site&bycat=" + category)
                           {
                               ImageUrl = ImagePath("folder.gif")
                           };
                node.Attributes["canEdit"] = "false";
                node.Attributes["canDelete"] = "false";
                parent.Nodes.Add(node);
            }
        }

        /// <summary>
        /// When no system-level groups exist, the defaults from LoadDefaultEventGroups are saved
        /// one by one at that level and appended to the fetched list. They therefore appear in this
        /// request, and later requests find them stored. If a Save throws, the loop stops and no
        /// group nodes are built.
        /// </summary>
        private void LoadSystemEventGroups(Telerik.Web.UI.RadTreeNode parent)
        {
            var eventGroups = EventGroupHandler.GetAll(Global.CurrentUser, EventEntityBase.AccessLevelType.ServerSystem);
            if (eventGroups.Count == 0)
            {
                var newEventGroups = EventGroupHandler.LoadDefaultEventGroups();
                foreach (var newEventGroup in newEventGroups)
                {
                    newEventGroup.Save(Global.CurrentUser, EventEntityBase.AccessLevelType.ServerSystem);
                }

                eventGroups.AddRange(newEventGroups);
            }

            foreach (var eventGroup in eventGroups)
            {
                var eventGroupName = eventGroup.EventGroupName;
                // Names starting with @ are looked up through GlobalString for display only. The
                // raw name stays in the node value, the bygroup URL and the folder attribute: @X
                // shows GlobalString("@X") but links with bygroup=@X.
                if (eventGroupName.StartsWith("@"))
                {
                    eventGroupName = GlobalString(eventGroup.EventGroupName);
                }
                var node = new Telerik.Web.UI.RadTreeNode(eventGroupName, eventGroup.EventGroupName, WebPath.VirtualAppPath + "Alerts/frmAlerts.aspx?level=system&bygroup=" + eventGroup.EventGroupName)
                           {
                               ImageUrl = ImagePath("folder.gif")
                           };
                // Group nodes are the only nodes in this tree without "false" canEdit and
                // canDelete attributes; instead they carry folder and level attributes naming the
                // group and its level.
                node.Attributes["folder"] = eventGroup.EventGroupName;
                node.Attributes["level"] = "system";
                parent.Nodes.Add(node);
            }
        }

        /// <summary>
        /// Site-level counterpart of LoadSystemEventGroups, with the same default seeding and
        /// naming, saved at ServerSite and tagged level=site.
        /// </summary>
        private void LoadSitesEventGroups(Telerik.Web.UI.RadTreeNode parent)
        {
            var eventGroups = EventGroupHandler.GetAll(Global.CurrentUser, EventEntityBase.AccessLevelType.ServerSite);
            if (eventGroups.Count == 0)
            {
                var newEventGroups = EventGroupHandler.LoadDefaultEventGroups();
                foreach (var newEventGroup in newEventGroups)
                {
                    newEventGroup.Save(Global.CurrentUser, EventEntityBase.AccessLevelType.ServerSite);
                }

                eventGroups.AddRange(newEventGroups);
            }

            foreach (var eventGroup in eventGroups)
            {
                var eventGroupName = eventGroup.EventGroupName;
                if (eventGroupName.StartsWith("@"))
                {
                    eventGroupName = GlobalString(eventGroup.EventGroupName);
                }
                var node = new Telerik.Web.UI.RadTreeNode(eventGroupName, eventGroup.EventGroupName, WebPath.VirtualAppPath + "Alerts/frmAlerts.aspx?level=site&bygroup=" + eventGroup.EventGroupName)
                           {
                               ImageUrl = ImagePath("folder.gif")
                           };
                node.Attributes["folder"] = eventGroup.EventGroupName;
                node.Attributes["level"] = "site";
                parent.Nodes.Add(node);
            }
        }

        /// <summary>
        /// User-level counterpart: groups are fetched and seeded at AccessLevelType.User and tagged
        /// level=user.
        /// </summary>
        private void LoadUsersEventGroups(Telerik.Web.UI.RadTreeNode parent)
        {
            var eventGroups = EventGroupHandler.GetAll(Global.CurrentUser, EventEntityBase.AccessLevelType.User);
            if (eventGroups.Count == 0)
            {
                var newEventGroups = EventGroupHandler.LoadDefaultEventGroups();
                foreach (var newEventGroup in newEventGroups)
                {
                    newEventGroup.Save(Global.CurrentUser, EventEntityBase.AccessLevelType.User);
                }

                eventGroups.AddRange(newEventGroups);
            }

            foreach (var eventGroup in eventGroups)
            {
                var eventGroupName = eventGroup.EventGroupName;
                if (eventGroupName.StartsWith("@"))
                {
                    eventGroupName = GlobalString(eventGroup.EventGroupName);
                }
                var node = new Telerik.Web.UI.RadTreeNode(eventGroupName, eventGroup.EventGroupName, WebPath.VirtualAppPath + "Alerts/frmAlerts.aspx?level=user&bygroup=" + eventGroup.EventGroupName)
                           {
                               ImageUrl = ImagePath("folder.gif")
                           };
                node.Attributes["folder"] = eventGroup.EventGroupName;
                node.Attributes["level"] = "user";
                parent.Nodes.Add(node);
            }
        }

        /// <summary>
        /// The last argument of each button is a script call, AddFolder(), EditFolder() or
        /// DeleteFolder(), to a function defined outside this class.
        /// </summary>
        private void LoadMbb()
        {
            MBB.AddButton("Add", "Add.png", "Add_Disabled.png", GlobalStrings.AddFolder, "AddFolder();");
            MBB.AddButton("Edit", "Edit.png", "Edit_Disabled.png", GlobalStrings.EditFolder, "EditFolder();");
            MBB.AddButton("Delete", "Delete.png", "Delete_Disabled.png", GlobalStrings.DeleteFolder, "DeleteFolder();");
        }

        #endregion

    }

}
