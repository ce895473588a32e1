/*
 * Lists the site's user accounts for a domain admin, with user-name search, sorting by name or
 * role, editing through a popup and deletion. The search text and sort order live in Session, so
 * they persist across postbacks. Each handler updates that state and calls GenerateGrid, which
 * loads the site's users, filters and sorts them in code, projects display rows and binds them.
 * Deletion refuses the site owner and the account in use and carries on with the other checked
 * rows.
 */
using System;
using System.Linq;
using System.Web;
using RalveLia.Config.ConfigFiles;
using EvbeDex.Web;
using SSWeb.HelperClasses;
using EvbeDex.HyperControls;

namespace SSWeb.Client
{
    public partial class frmUsers : CustomPage
    {
        private string SortString
        {
            get
            {
                // Defaults to "name asc". The value is parsed by GetUsersSorted rather than passed
                // to a dynamic query.
                return Session["UserSortString"] as string ?? "name asc";
            }
            set { Session["UserSortString"] = value; }
        }

        private string SearchString
        {
            get
            {
                // An unset value yields an empty string, which SearchFilter treats as no filter.
                if (Session["LastUserSearchString"] != null)
                {
                    return (string)Session["LastUserSearchString"];
                }
                return string.Empty;
            }
            set { Session["LastUserSearchString"] = value; }
        }

        protected override void OnInit(EventArgs e)
        {
            HyperGrid1.RegenerateGrid += HyperGrid1_RegenerateGrid;
            HyperGrid1.SortChanged += HyperGrid1_SortChanged;
            searchBar.DoSearch += searchBar_DoSearch;
            searchBar.ClearSearch += searchBar_ClearSearch;

            btnAdd.ClientSideCommand =String.Format("Popup('{0}Client/frmUser.aspx', 800, 600, '');",WebPath.VirtualAppPath);
            btnDelete.Click += btnDelete_Click;
            // Edit opens the editor of the checked account, as a double-click on its row does
            btnEdit.Click += (sender, args) =>
            {
                // Checked row keys are user names because the checkbox column binds "name". Only
                // the first checked row is opened, and nothing happens when none is checked. The
                // registered script opens the popup once the postback returns.
                foreach (string id in HyperGrid1.CheckedRows.Take(1))
                    System.Web.UI.ScriptManager.RegisterStartupScript(this, GetType(), "edit", string.Format("Popup('{0}', 800, 600, '');", GetUsersEditUrl(ConfigUser.GetOne(Authentication.ActiveAccount.SiteID, id, false))), true);
            };

            lnkRefresh.Click += lnkRefresh_Click;

            Load += Page_Load;
            base.OnInit(e);
        }

        protected void Page_Load(object sender, EventArgs e)
        {
            Title = GlobalStrings.Users;

            //Users.aspx should only be viewable by site admins
            if (Authentication.ActiveAccount.SecurityLevel != AuthenticationSecurityLevel.DomainAdmin)
            {
                // Redirect(url) ends the response, so the rest of Page_Load does not run for
                // non-admins.
                Response.Redirect("~/Default.aspx");
            }

            contextMenu.CreateContext(HyperGrid1, null, new object[] { btnEdit, btnDelete });

            if (!IsPostBack)
            {
                // Restores the last search into the box on first load, so the visible filter
                // matches the grid.
                searchBar.TextBox.Text = SearchString;
                GenerateGrid();
            }
        }

        private void HyperGrid1_SortChanged(object sender, HyperGrid.SortChangedEventArgs args)
        {
            SortString = args.SortString;
            GenerateGrid();
        }

        void HyperGrid1_RegenerateGrid(object sender, EventArgs args)
        {
            GenerateGrid();
        }

        void searchBar_ClearSearch(object sender, EventArgs e)
        {
            SearchString = string.Empty;
            GenerateGrid();
        }

        void searchBar_DoSearch(object sender, UserControls.SearchBarDoSearchEventArgs e)
        {
            // A query made only of spaces trims to empty, which disables filtering just as Clear
            // does.
            SearchString = e.Query.Trim();
            GenerateGrid();
        }

        void btnDelete_Click(object sender, EventArgs e)
        {
            var auth = Authentication.ActiveAccount;
            foreach (string id in HyperGrid1.CheckedRows)
            {
                //Don't allow deleting the primary domain admin or the currently active account
                var user = ConfigUser.GetOne(auth.SiteID, id, false);

                // The site owner is checked before the current account, which is matched on both
                // user name and site ID.
                if (user.IsSiteOwner)
                {
                    ResultFailure = Strings.Client.frmUsers.ErrorCannotDeletePrimaryAdmin;
                }
                else if (user.UserName == auth.Username && user.SiteID == auth.SiteID)
                {
                    ResultFailure = Strings.Client.frmUsers.ErrorCannotDeleteCurrent;
                }
                else
                {
                    //Delete the user
                    ConfigUser.Delete(auth.SiteID, id);
                }
            }
            GenerateGrid();
        }

        void lnkRefresh_Click(object sender, EventArgs e)
        {
            GenerateGrid();
        }

        private void GenerateGrid()
        {
            try
            {
                // Filtering happens before sorting, so only matching users are sorted.
                ConfigUser[] allUsers = ConfigUser.GetAllForSite(Authentication.ActiveAccount.SiteID);
                allUsers = SearchFilter(allUsers);
                ConfigUser[] sortedUsers = GetUsersSorted(allUsers);

                // The projection is deferred and runs when ToList is called below.
                var usersList = sortedUsers.Select(u => new
                                                        {
                                                            image = GetUsersRoleImage(u),
                                                            name = u.UserName,
                                                            role = GetUsersRoleText(u),
                                                            editUrl = GetUsersEditUrl(u)
                                                        });

                SetupHyperGrid();

                var usersListAsList = usersList.ToList();
                (Master as EvbeDex.MasterPages.V5.Inner).SetSecondaryTitle(string.Format(GlobalStrings.GridCounter, usersListAsList.Count));

                HyperGrid1.QuickBind(usersListAsList);
            }
            catch{}
        }

        private ConfigUser[] GetUsersSorted(ConfigUser[] users)
        {
            // For example, "role desc" splits into ["role","desc"] and sorts by role text
            // descending. Descending needs exactly two tokens with "desc" second, so "name  desc"
            // with a double space yields three tokens and sorts ascending. An unknown first token
            // such as "email" falls back to name ascending.
            string[] sortComponents = SortString.Trim().ToLowerInvariant().Split(' ');
            var firstSortComponent = sortComponents[0];
            var sortAsc = !(sortComponents.Length == 2 && sortComponents[1] == "desc");

            switch(firstSortComponent)
            {
                case "name":
                    if(sortAsc)
                    {
                        return users.OrderBy(u => u.UserName).ToArray();
                    }
                    return users.OrderByDescending(u => u.UserName).ToArray();

                case "role":
                    if(sortAsc)
                    {
                        // Sorts by the localized role text, so role order is alphabetical in the
                        // current language.
                        return users.OrderBy(GetUsersRoleText).ToArray();
                    }
                    return users.OrderByDescending(GetUsersRoleText).ToArray();
                    
                default:
                    return users.OrderBy(u => u.UserName).ToArray();
            }
        }

        private string GetUsersRoleText(ConfigUser user)
        {
            // The owner is tested first, so an owner whose level is "admin" still shows as primary
            // admin.
            if (user.IsSiteOwner)
            {
                return Strings.Client.frmUsers.Role_PrimaryAdmin;
            }
            // The level is compared to "admin" without regard to case, and any other value shows
            // as a plain user.
            if (user.SecurityLevel.ToLowerInvariant() == "admin")
            {
                return GlobalStrings.Administrator;
            }
            return GlobalStrings.User;
        }

        private string GetUsersRoleImage(ConfigUser user)
        {
            if (user.IsSiteOwner || user.SecurityLevel.ToLowerInvariant() == "admin")
            {
                return "admin.gif";
            }
            return "user.gif";
        }

        private string GetUsersEditUrl(ConfigUser user)
        {
            // Encoding keeps names containing spaces or & intact in the query string.
            return String.Format(WebPath.VirtualAppPath + "Client/frmUser.aspx?username={0}", HttpUtility.UrlEncode(user.UserName));
        }

        private ConfigUser[] SearchFilter(ConfigUser[] users)
        {
            if (String.IsNullOrEmpty(SearchString))
            {
                return users;
            }
            // InvariantCulture comparison is case-sensitive, so searching "adm" does not match
            // "Admin".
            return users.Where(u => u.UserName.IndexOf(SearchString, StringComparison.InvariantCulture) != -1).ToArray();
        }

        private void SetupHyperGrid()
        {
            HyperGrid1.SortString = SortString;
            // Clearing stops repeated GenerateGrid calls from adding the columns again.
            HyperGrid1.Columns.Clear();
            HyperGrid1.Columns.Add(new HGUrlColumn("editUrl"));
            HyperGrid1.Columns.Add(new HGCheckBoxColumn("name"));
            HyperGrid1.AddColumn(new HGDataColumn("name", GlobalStrings.UserName)).EnableSorting("name asc", "name desc");
            HyperGrid1.AddColumn(new HGDataColumn("role", Strings.Client.frmUsers.Role)).EnableSorting("role asc", "role desc");
            // Double-click relies on the URL column being added first, at index 0.
            HyperGrid1.DoubleClickUrlColumn = HyperGrid1.Columns[0] as HGUrlColumn; 
            HyperGrid1.DoubleClickCallback = "Popup";

        }
    }
}
