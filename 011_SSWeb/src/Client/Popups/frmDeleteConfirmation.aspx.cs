/*
 * Confirms a delete in a popup, then either removes custom reports itself or hands the delete back
 * to the parent page. The query string carries an item count, a flag for custom-report deletion
 * and a comma-separated list of report guids. Page_Load builds the prompt from these values and
 * the OK handler acts on the same values.
 */
using System;
using System.Linq;
using System.Web;
using System.Web.UI;
using EvbeDex.Web;
using SSWeb.HelperClasses;

namespace SSWeb.Client.Popups
{
    public partial class frmDeleteConfirmation : CustomPage
    {
        public int DeleteItems
        {
            get { return Request.QueryInt("Items") ?? 0; }
        }

        public bool IsCustomReportDelete
        {
            get { return Request.QueryBool("customreport") ?? false; }
        }

        /// <summary>
        /// Guids of the custom reports to remove, split from the comma-separated CRItems query
        /// value. An absent parameter is treated as an empty string before splitting.
        /// </summary>
        public string[] CustomReportItems
        {
            get { return (Request.QueryString["CRItems"] ?? "").Split(','); }
        }

        protected override void OnInit(EventArgs e)
        {
            btnOk.Click += OKButton_Click;
            Load += Page_Load;

            base.OnInit(e);
        }

        void Page_Load(object sender, EventArgs e)
        {
            Title = GlobalStrings.Message;

            // Cancel is offered only when a positive item count was passed. With no count, the
            // dialog works as a plain notice.
            btnCancel.Visible = DeleteItems > 0;

            if (IsPostBack) return;
            if (IsCustomReportDelete)
            {
                lblNoteText.Text = CustomReportItems.Any() ? string.Format(GlobalStrings.GenericDelete, CustomReportItems.Count()) : GlobalStrings.NoItemSelected;
            }
            else
            {
                lblNoteText.Text = DeleteItems > 0 ? string.Format(GlobalStrings.GenericDelete, DeleteItems) : GlobalStrings.NoItemSelected;
            }
        }

        private void OKButton_Click(object sender, EventArgs e)
        {
            if (IsCustomReportDelete)
            {
                try
                {
                    // Works on a copy of the user's reports and saves only when the filtered list
                    // is shorter. A request whose guids match no report therefore writes nothing.
                    var items = new System.Collections.Generic.List<RalveLia.Config.CustomReport>(CurrentUser.CustomReports);
                    var newItems = items.Where(rptItem => !CustomReportItems.Contains(rptItem.guid)).ToList();
                    if (items.Count != newItems.Count)
                    {
                        CurrentUser.CustomReports = newItems;
                        CurrentUser.Save();
                    }
                }
                catch
                { }
                // The session flag and the top.UpdateGrid call let the calling page see that a
                // delete happened and refresh its grid before the popup closes.
                Session["CustomReportsViewDeleteClicked"] = true;
                ScriptManager.RegisterStartupScript(Page, GetType(), "OkWindow", "top.UpdateGrid(); ClosePopup();", true);
            }
            else
            {
                // For other deletes, the popup just closes and calls parent.DoDelete, so the
                // actual removal is carried out by the parent page.
                ScriptManager.RegisterStartupScript(Page, GetType(), "OkWindow", "ClosePopup();",
                                                   true);
                ScriptManager.RegisterStartupScript(Page, GetType(), "Delete", "parent.DoDelete();", true);
            }

        }
    }
}
