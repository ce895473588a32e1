using System;
using System.Web.UI;
using System.Web.UI.WebControls;
using EvbeDex.Web.Controls;
using SSWeb.HelperClasses;

namespace SSWeb.UserControls
{
    /// <summary>
    /// Shows the delete confirmation per client-side code in the client page being used on
    /// </summary>
    public class DeleteConfirmation : UserControl
    {
        protected GlobalizedCheckbox chkHide;
        protected ButtonBarIcon SaveButton;
        protected ButtonBarIcon CancelButton;
        protected Literal HeaderText;

        protected void Page_Load(object sender, EventArgs e)
        {
            HeaderText.Text = GlobalStrings.Message;

            // Force the confirmation message on the client page unless this is an async or callback request
            if (!Page.IsAsync && !Page.IsCallback)
            {
                // The count span starts at 0 and carries a fixed id so client script can find it
                // and fill in the number of selected items before the prompt is shown.
                string genericDeleteString = string.Format(GlobalStrings.GenericDelete, "<span id=\"DeleteConfirmCount\">0</span>");

                // Write the javascript for the delete confirmation message to the page
                ScriptManager.RegisterStartupScript(Page, GetType(), "DeleteConfirmation", "var confirmationDialogKeys = new Object(); " +
                                                                                            string.Format("confirmationDialogKeys['@Delete'] = '{0}'; ", genericDeleteString) +
                                                                                            "confirmationDialogKeys['@GenericDelete'] = confirmationDialogKeys['@Delete']; " +
                                                                                            string.Format("confirmationDialogKeys['@DeleteConfirm'] = '{0}'; ", GlobalStrings.DeleteConfirm) +
                                                                                            string.Format("confirmationDialogKeys['@PurgeConfirm'] = '{0}'; ", GlobalStrings.PurgeConfirm), true);
            }
        }
    }
}
