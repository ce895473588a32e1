using System;
using EvbeDex.Web.Controls;
using SSWeb.HelperClasses;

namespace SSWeb.UserControls
{
    public class SearchBar : System.Web.UI.UserControl
    {
        protected System.Web.UI.WebControls.Label FilterBoxLabel;
        protected ButtonBarImageIcon btnGo;
        protected ButtonBarImageIcon btnClear;
        protected System.Web.UI.WebControls.TextBox FilterBox;
        protected ScriptBlock filterbarScripts;

        /// <summary>
        /// The text returned from the Search box
        /// </summary>
        public System.Web.UI.WebControls.TextBox TextBox
        {
            get { return FilterBox; }
        }

        /// <summary>
        /// The value of the search text box when nothing is entered in it.
        /// </summary>
        public System.Web.UI.WebControls.Label Label
        {
            get { return FilterBoxLabel; }
        }

        /// <summary>
        /// Handles the DoSearch event
        /// </summary>
        public event EventHandler<SearchBarDoSearchEventArgs> DoSearch;
        public void InvokeClearSearch(EventArgs e)
        {
            // The event is raised only when a handler is attached; with none, clicking does
            // nothing beyond clearing the box.
            if (this.ClearSearch != null)
            {
                this.ClearSearch(this, e);
            }
        }


        /// <summary>
        /// Handles the existing ClearSearch event
        /// </summary>
        public event EventHandler ClearSearch;
        public void InvokeDoSearch(SearchBarDoSearchEventArgs e)
        {
            if (DoSearch != null)
            {
                DoSearch(this, e);
            }
        }
        

        /// <summary>
        /// Sets the method mapping for the different events
        /// </summary>
        /// <param name="e"></param>
        protected override void OnInit(EventArgs e)
        {
            base.OnInit(e);
            btnGo.Click += BtnGoOnClick;
            btnClear.Click += BtnClearOnClick;
        }

        /// <summary>
        /// Clears the search filter and triggers the ClearSearch event
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="eventArgs"></param>
        private void BtnClearOnClick(object sender, EventArgs eventArgs)
        {
            // The box is emptied before the event fires so handlers that read TextBox see the
            // cleared value.
            TextBox.Text = string.Empty;
            InvokeClearSearch(EventArgs.Empty);
        }

        /// <summary>
        /// Triggers the DoSearch event, or the ClearSearch event when no search text is entered
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="eventArgs"></param>
        private void BtnGoOnClick(object sender, EventArgs eventArgs)
        {
            // The text is trimmed first, so whitespace-only input compares as empty and leading or
            // trailing spaces never reach the search.
            string sText = FilterBox.Text.Trim();
            // Text equal to the label's prompt counts as no search and raises ClearSearch instead
            // of searching for the prompt itself; an empty box still raises DoSearch with an empty
            // string.
            if (sText == this.Label.Text)
                InvokeClearSearch(EventArgs.Empty);
            else
                InvokeDoSearch(new SearchBarDoSearchEventArgs(sText));
            // Focus returns to the box only when something was typed, so a cleared search leaves
            // focus where it was.
            if (sText.Length > 0)
            {
                FilterBox.Focus();
            }
        }
        
        /// <summary>
        /// Handles the page load
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        protected void Page_Load(object sender, System.EventArgs e)
        {
            // The prompt text is set on every load, so it is in place before any button click
            // handler compares against it.
            FilterBoxLabel.Text = GlobalStrings.FilterBarSearchString;
        }
    }
}
