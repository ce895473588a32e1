/*
 * A pager web control that draws First, previous-group and previous-page links, a window of page
 * numbers, a total, and the matching forward links, either as text or as images. All paging state
 * lives in the nested cs object, which round-trips through control state as one pipe-delimited
 * string, since view state is turned off in OnInit. A click either posts back "p=N", which
 * RaisePostBackEvent handles by setting the page, marking the linked HyperGrid as changed and
 * raising PageChanged, or it navigates to a query-string URL. Callers normally call
 * SetupPageLimits with their item count, then use StartIndex or GetPageInList to take the current
 * page's slice.
 */
using System;
using System.Text;
using System.ComponentModel;
using System.Collections.Generic;
using System.Web.UI;
using System.Web.UI.WebControls;

namespace EvbeDex.HyperControls
{
    public class HyperPager : WebControl, IPostBackEventHandler
    {
        #region guts

        /// <summary>
        /// Used to allow saving state for partial postbacks
        /// </summary>
        protected class cs
        {
            /// <summary>
            /// Serializes fields by position: grid "Grid1", 5 pages, page 2, window 9, 20 per page,
            /// Postback gives "Grid1|5|2|9|20|0". The grid ID must not contain '|', or the later
            /// fields shift.
            /// </summary>
            public override string ToString()
            {
                return string.Format("{0}|{1}|{2}|{3}|{4}|{5}", HyperGridControl, TotalPages.ToString(), CurrentPageIndex.ToString(),
                    PagesToShowInControl.ToString(), ItemsPerPage.ToString(), ((int)NavigateMode).ToString());
            }

            /// <summary>
            /// Reads fields by position. Missing trailing parts keep their defaults, and a
            /// non-numeric part makes int.Parse throw.
            /// </summary>
            public void Parse(string s)
            {
                int val;
                string[] pts = s.Split('|');
                for (int i = 0; i < pts.Length; ++i)
                {
                    switch (i)
                    {
                        case 0:
                            HyperGridControl = pts[i];
                            break;
                        case 1:
                            TotalPages = int.Parse(pts[i]);
                            break;
                        case 2:
                            CurrentPageIndex = int.Parse(pts[i]);
                            break;
                        case 3:
                            PagesToShowInControl = int.Parse(pts[i]);
                            break;
                        case 4:
                            ItemsPerPage = int.Parse(pts[i]);
                            break;
                        case 5:
                            val = int.Parse(pts[i]);
                            NavigateMode = (NavigateModes)val;
                            break;
                    }
                }
            }

            public string HyperGridControl = string.Empty;
            public int TotalPages = 1;
            public int CurrentPageIndex = 0;
            public int PagesToShowInControl = 9;
            public int ItemsPerPage = 20;
            public NavigateModes NavigateMode = NavigateModes.Postback;
        }

        /// <summary>
        /// Backing store for every paging property below. LoadControlState replaces it with a new
        /// instance.
        /// </summary>
        protected cs csinstance = new cs();

        #endregion

        #region lists and stuff

        /// <summary>
        /// Returns a pset of the list that represents this pages items
        /// </summary>
        public List<T> GetPageInList<T>(List<T> list)
        {
            // For any page but the last, this takes a full page. The last page takes the
            // remainder: 45 items at 20 per page give 3 pages, and page 2 is GetRange(40, 5).
            // TotalPages must match the list's size, or GetRange throws.
            if (CurrentPageIndex < TotalPages - 1)
                return list.GetRange(CurrentPageIndex * ItemsPerPage, ItemsPerPage);
            else
                return list.GetRange(CurrentPageIndex * ItemsPerPage, list.Count - (CurrentPageIndex * ItemsPerPage));
        }

        /// <summary>
        /// Top index item in this page. (ipp * cpi)
        /// </summary>
        public int StartIndex
        {
            // Zero-based index of the page's first item: page 2 at 20 per page starts at 40.
            get { return CurrentPageIndex * ItemsPerPage; }
        }
        #endregion

        #region properties
        protected override void LoadControlState(object savedState)
        {
            // Saved state is the string from SaveControlState, parsed back field by field.
            csinstance = new cs();
            csinstance.Parse(savedState as string);
        }

        protected override object SaveControlState()
        {
            return csinstance.ToString();
        }

        /// <summary>
        /// These properties read and write csinstance directly, so their values persist through
        /// control state. HyperGridControl holds the ID that RaisePostBackEvent passes to
        /// FindControl.
        /// </summary>
        [Category("Behavior")]
        [DefaultValue("")]
        [Bindable(true)]
        public string HyperGridControl
        {
            get
            {
                return csinstance.HyperGridControl;
            }
            set
            {
                csinstance.HyperGridControl = value;
            }
        }

        [Bindable(true)]
        [DefaultValue("1")]
        [Category("Behavior")]
        public int TotalPages
        {
            get
            {
                return csinstance.TotalPages;
            }
            set
            {
                csinstance.TotalPages = value;
            }
        }

        [Bindable(true)]
        [Category("Behavior")]
        [DefaultValue("0")]
        public int CurrentPageIndex
        {
            get
            {
                return csinstance.CurrentPageIndex;
            }
            set
            {
                csinstance.CurrentPageIndex = value;
            }
        }

        [Bindable(true)]
        [Category("Behavior")]
        [DefaultValue("9")]
        public int PagesToShowInControl
        {
            get
            {
                return csinstance.PagesToShowInControl;
            }
            set
            {
                csinstance.PagesToShowInControl = value;
            }
        }

        [Category("Behavior")]
        [Bindable(true)]
        [DefaultValue("9")]
        public int ItemsPerPage
        {
            get
            {
                return csinstance.ItemsPerPage;
            }
            set
            {
                csinstance.ItemsPerPage = value;
            }
        }

        [Category("Behavior")]
        [Bindable(true)]
        public NavigateModes NavigateMode
        {
            get
            {
                return csinstance.NavigateMode;
            }
            set
            {
                csinstance.NavigateMode = value;
            }
        }
        #endregion

        #region events

        /// <summary>
        /// Carries the zero-based page index that was current when the event was raised.
        /// </summary>
        public class PageChangedEventArgs : EventArgs
        {
            private int _pageNumber;
            public int PageNumber
            {
                get
                {
                    return _pageNumber;
                }
            }

            public PageChangedEventArgs(int page)
            {
                _pageNumber = page;
            }
        }

        public delegate void PageChangedEventHandler(object sender, PageChangedEventArgs args);
        public event PageChangedEventHandler PageChanged;

        /// <summary>
        /// Fires event to bubble
        /// </summary>
        /// <param name="e"></param>
        protected virtual void OnPageChanged(PageChangedEventArgs e)
        {
            // Raised only if a handler is attached.
            if (PageChanged != null)
                PageChanged(this, e);
        }
        #endregion

        #region override
        protected override void OnInit(EventArgs e)
        {
            // Registering for control state keeps paging working even with EnableViewState set to
            // false on the next line.
            Page.RegisterRequiresControlState(this);
            CssClass = "HyperPager";
            EnableViewState = false;
            base.OnInit(e);
        }
        #endregion

        #region group interfaces
        /// <summary>
        /// Get the group index
        /// </summary>
        private int GroupIndex
        {
            get
            {
                // Integer division: page 10 with a window of 9 is in group 1.
                return CurrentPageIndex / PagesToShowInControl;
            }
        }

        /// <summary>
        /// Returns the amount of groups based on the pagestoshow and the total pages
        /// </summary>
        private int TotalGroups
        {
            get
            {
                // Number of window-sized groups plus one: 20 pages with 9 per group gives 3.
                return (TotalPages / PagesToShowInControl) + 1;
            }
        }

        /// <summary>
        /// If this group shows the first page in the grid
        /// </summary>
        private bool IsFirstGroup
        {
            get
            {
                return GroupIndex == 0;
            }
        }

        /// <summary>
        /// If this group shows the last page of the grid
        /// </summary>
        private bool IsLastGroup
        {
            get
            {
                return GroupIndex == TotalGroups - 1;
            }
        }

        /// <summary>
        /// Gets the index of the previous group
        /// </summary>
        private int PreviousGroupIndex
        {
            get
            {
                // Steps back one window width, clamped at 0: page 12 with 9 per window gives 3,
                // and page 4 gives 0.
                if (CurrentPageIndex < PagesToShowInControl)
                    return 0;
                else
                    return CurrentPageIndex - PagesToShowInControl;
            }
        }
        #endregion

        private int PageIndexPrevGroup
        {
            get
            {
                int nextPage = CurrentPageIndex - PagesToShowInControl;
                if (nextPage < 0)
                    nextPage = 0;
                return nextPage;
            }
        }

        private int PageIndexNextGroup
        {
            get
            {
                int nextPage = CurrentPageIndex + PagesToShowInControl;
                // Clamped to the last page: page 15 plus 9 with 20 pages gives 19.
                if (nextPage >= TotalPages)
                    nextPage = TotalPages - 1;
                return nextPage;
            }
        }

        private int PageIndexPrevPage
        {
            get
            {
                int nextPage = CurrentPageIndex - 1;
                if (nextPage < 0)
                    nextPage = 0;
                return nextPage;
            }
        }

        private int PageIndexNextPage
        {
            get
            {
                int nextPage = CurrentPageIndex + 1;
                if (nextPage >= TotalPages)
                    nextPage = TotalPages - 1;
                return nextPage;
            }
        }

        private int PageIndexCurrentGroupStart
        {
            get
            {
                // First page of the current group: group 1 with 9 per group starts at page 9.
                return GroupIndex * PagesToShowInControl;
            }
        }

        #region pager interfaces

        /// <summary>
        /// Sets the itemsperpage and totalpages properties from the given parameters
        /// and sets the current page index in range
        /// </summary>
        /// <param name="itemsPerPage"></param>
        /// <param name="totalItems"></param>
        public void SetupPageLimits(int itemsPerPage, int totalItems)
        {
            ItemsPerPage = itemsPerPage;
            // Ceiling division: 45 items at 20 per page gives (45+19)/20 = 3, and 40 items give 2.
            // itemsPerPage must be above zero, since it is the divisor.
            TotalPages = (totalItems + (itemsPerPage - 1)) / itemsPerPage;
            // No items gives zero pages and forces page 0. Otherwise an index past the end moves
            // to the last page.
            if (TotalPages == 0)
                CurrentPageIndex = 0;
            else if (CurrentPageIndex >= TotalPages)
                CurrentPageIndex = TotalPages - 1;
        }

        /// <summary>
        /// According to page groupings, makes a list of all the pages. if the current page
        /// grouping shows less than the total shown in the group, select the pages before it
        /// until there is the total spot shown. if none, simply return list of what's shown 
        /// </summary>
        /// <returns></returns>
        public List<int> GetPagesToDraw()
        {
            // Centres the window on the current page. With a window of 9, page 10 starts at 6.
            int StartPage = CurrentPageIndex - (PagesToShowInControl / 2);
            if (StartPage < 0) StartPage = 0;
            List<int> pagesToDraw = new List<int>(PagesToShowInControl);
            // Pages past the end are made up by adding earlier pages at the front. With 12 pages,
            // pages 6 to 11 are added, then 5, 4 and 3 are inserted, giving pages 3 to 11.
            for (int i = StartPage; i < StartPage + PagesToShowInControl; ++i)
            {
                if (i < TotalPages)
                    pagesToDraw.Add(i);
                else
                {
                    // With no pages the list stays empty. With fewer pages than the window,
                    // insertion stops at page 0, so 3 pages give just 0, 1 and 2.
                    if (pagesToDraw.Count == 0)
                        break;
                    int previousIndex = pagesToDraw[0] - 1;
                    if (previousIndex >= 0)
                        pagesToDraw.Insert(0, previousIndex);
                    else
                        break;
                }
            }
            return pagesToDraw;
        }
        #endregion

        #region Text interface
        public string TextFirst = "First";
        public string TextLast = "Last";
        /// <summary>
        /// Link texts are written without HTML encoding, so entity strings like these display as
        /// angle brackets.
        /// </summary>
        public string TextPreviousGroup = "&lt;&lt;";
        public string TextNextGroup = "&gt;&gt;";
        public string TextPreviousPage = "&lt;";
        public string TextNextPage = "&gt;";
        public string TextTotalFormatString = "of {0}";
        /// <summary>
        /// Filled with the zero-based target index. The first page has its own format, so its link
        /// can use a different URL.
        /// </summary>
        public string NavigateQueryFormatString = "{0}";
        public string NavigateQueryFormatStringFirstPage = "{0}";

        /// <summary>
        /// Prepended directly to image file names, so it needs a trailing slash: "/img/" gives
        /// "/img/endArrow_L.gif". When empty, text links are used.
        /// </summary>
        public string PagerImageFolder = "";
        #endregion

        #region render
        protected override void Render(HtmlTextWriter output)
        {
            // In the designer only a placeholder box with the control's ID is drawn.
            if (this.DesignMode)
                output.Write("<div style='padding: 5px 5px 5px 5px; border: dotted 1px Red; background-color: #fff0f0;'>First 1 2 3 Last ({0})</div>", this.ID);
            else
            {
                //validate current pages
                if (CurrentPageIndex > TotalPages - 1)
                    CurrentPageIndex = TotalPages - 1;
                // This runs after the upper clamp. With TotalPages 0 that clamp sets the index to
                // -1, and this step brings it back to 0.
                if (CurrentPageIndex < 0)
                    CurrentPageIndex = 0;

                //save indent
                int prevIndent = output.Indent;
                // The writer's own indentation is zeroed and restored at the end. Layout uses this
                // control's indent counter instead.
                output.Indent = 0;

                NewLine(output);
                Indent(output);
                output.Write("<!-- ********************************************************************************************************************* -->");
                NewLine(output);
                Indent(output);
                // The outer span carries the ClientID and a class of CssClass plus "Wrapper", for
                // example "HyperPagerWrapper".
                output.Write("<span class=\"{0}Wrapper\" id=\"{1}\" radresizestoplookup=\"true\" radshowstoplookup=\"true\">", CssClass, this.ClientID);
                ++indent;
                NewLine(output);
                Indent(output);
                output.Write("<span class=\"{0}\">", CssClass);
                ++indent;

                // With an empty window, for example zero pages, no links or total are drawn, only
                // the wrappers.
                List<int> pagesToDraw = GetPagesToDraw();
                if (pagesToDraw.Count > 0)
                {
                    if (String.IsNullOrEmpty(PagerImageFolder))
                    {
                        //default stuff
                        WriteLink(output, TextFirst, CurrentPageIndex != 0, 0, "hpGroup");
                        // Previous-group is live only when the window does not already start at
                        // page 0.
                        WriteLink(output, TextPreviousGroup, pagesToDraw[0] != 0, PageIndexPrevGroup, "hpGroup");
                        WriteLink(output, TextPreviousPage, CurrentPageIndex != 0, PageIndexPrevPage, "hpGroup");
                    }
                    else
                    {
                        //write the image links
                        if (CurrentPageIndex != 0)
                            WriteLink(output, string.Format("<img src='{0}endArrow_L.gif' align='absmiddle' />", PagerImageFolder), CurrentPageIndex != 0, 0, "pagerarrow");
                        else
                            WriteLink(output, string.Format("<img src='{0}endArrow_L_disabled.gif' align='absmiddle' />", PagerImageFolder), CurrentPageIndex != 0, 0, "pagerarrow");
                        if (pagesToDraw[0] != 0)
                            WriteLink(output, string.Format("<img src='{0}doubleArrow_L.gif' align='absmiddle' />", PagerImageFolder), pagesToDraw[0] != 0, PageIndexPrevGroup, "pagerarrow");
                        else
                            WriteLink(output, string.Format("<img src='{0}doubleArrow_L_disabled.gif' align='absmiddle' />", PagerImageFolder), pagesToDraw[0] != 0, PageIndexPrevGroup, "pagerarrow");

                        if (CurrentPageIndex != 0)
                            WriteLink(output, string.Format("<img src='{0}singleArrow_L.gif' align='absmiddle' />", PagerImageFolder), CurrentPageIndex != 0, PageIndexPrevPage, "pagerarrow");
                        else
                            WriteLink(output, string.Format("<img src='{0}singleArrow_L_disabled.gif' align='absmiddle' />", PagerImageFolder), CurrentPageIndex != 0, PageIndexPrevPage, "pagerarrow");
                    }

                    // Numbers are shown one-based. The current page is plain text with class
                    // hpPageCurrent, and other pages are links.
                    foreach (int pageIndex in pagesToDraw)
                    {
                        if (pageIndex == CurrentPageIndex)
                            WriteLink(output, (pageIndex + 1).ToString(), CurrentPageIndex != pageIndex, pageIndex, "hpPageCurrent");
                        else
                            WriteLink(output, (pageIndex + 1).ToString(), CurrentPageIndex != pageIndex, pageIndex, "hpPage");
                    }

                    NewLine(output);
                    Indent(output);
                    // Shows the total through TextTotalFormatString: 5 pages with "of {0}" shows
                    // "of 5".
                    output.Write("<span class=\"{1}\">{0}</span>", String.Format(TextTotalFormatString, TotalPages), "hpPage");

                    if (String.IsNullOrEmpty(PagerImageFolder))
                    {
                        //default stuff
                        WriteLink(output, TextNextPage, CurrentPageIndex != TotalPages - 1, PageIndexNextPage, "hpGroup");
                        // Next-group is live while the current page is before TotalPages - 1 -
                        // window/2: with 20 pages and a window of 9, that means pages 0 to 14.
                        WriteLink(output, TextNextGroup, CurrentPageIndex < TotalPages - 1 - (PagesToShowInControl / 2), PageIndexNextGroup, "hpGroup");
                        WriteLink(output, TextLast, CurrentPageIndex != TotalPages - 1, TotalPages - 1, "hpGroup");
                    }
                    else
                    {
                        //write the image links
                        if(CurrentPageIndex != TotalPages -1)
                            WriteLink(output, string.Format("<img src='{0}singleArrow_R.gif' align='absmiddle' />", PagerImageFolder), CurrentPageIndex != TotalPages -1, PageIndexNextPage, "pagerarrow");
                        else
                            WriteLink(output, string.Format("<img src='{0}singleArrow_R_disabled.gif' align='absmiddle' />", PagerImageFolder), CurrentPageIndex != TotalPages -1, PageIndexNextPage, "pagerarrow");

                        if (CurrentPageIndex < TotalPages - 1 - (PagesToShowInControl / 2))
                            WriteLink(output, string.Format("<img src='{0}doubleArrow_R.gif' align='absmiddle' />", PagerImageFolder), CurrentPageIndex < TotalPages - 1 - (PagesToShowInControl / 2), PageIndexNextGroup, "pagerarrow");
                        else
                            WriteLink(output, string.Format("<img src='{0}doubleArrow_R_disabled.gif' align='absmiddle'  />", PagerImageFolder), CurrentPageIndex < TotalPages - 1 - (PagesToShowInControl / 2), PageIndexNextGroup, "pagerarrow");

                        if(CurrentPageIndex != TotalPages - 1)
                            WriteLink(output, string.Format("<img src='{0}endArrow_R.gif' align='absmiddle' />", PagerImageFolder), CurrentPageIndex != TotalPages - 1, TotalPages - 1, "pagerarrow");
                        else
                            WriteLink(output, string.Format("<img src='{0}endArrow_R_disabled.gif' align='absmiddle' />", PagerImageFolder), CurrentPageIndex != TotalPages - 1, TotalPages - 1, "pagerarrow");
                    }
                }

                --indent;
                NewLine(output);
                Indent(output);
                output.Write("</span>");
                --indent;
                NewLine(output);
                Indent(output);
                output.Write("</span>");
                NewLine(output);
                Indent(output);
                output.Write("<!-- ********************************************************************************************************************* -->");
                NewLine(output);

                //restore indents
                output.Indent = prevIndent;
                // The indent is restored before this WriteLine, so the closing newline uses the
                // caller's indentation.
                output.WriteLine();
            }
        }

        /// <summary>
        /// Writes one span. When shouldBeLink is false the text is written without a link, so
        /// disabled buttons keep their class but cannot be clicked.
        /// </summary>
        private void WriteLink(HtmlTextWriter output, string val, bool shouldBeLink, int DestIndex, string spanclass)
        {
            NewLine(output);
            Indent(output);
            if (shouldBeLink)
            {
                switch (NavigateMode)
                {
                    case NavigateModes.Postback:
                        // The postback argument "p=N" is handled by RaisePostBackEvent on the
                        // server.
                        output.Write("<span class=\"{1}\"><a href=\"{2}\">{0}</a></span>", val, spanclass, Page.ClientScript.GetPostBackClientHyperlink(this, "p=" + DestIndex.ToString()));
                        break;
                    case NavigateModes.QueryString:
                        // Query-string mode formats the zero-based DestIndex into the page's URL
                        // pattern, using the first-page pattern when DestIndex is 0.
                        if (DestIndex == 0) output.Write("<span class=\"{1}\"><a href=\"{2}\">{0}</a></span>", val, spanclass, string.Format(NavigateQueryFormatStringFirstPage, DestIndex));
                        else output.Write("<span class=\"{1}\"><a href=\"{2}\">{0}</a></span>", val, spanclass, string.Format(NavigateQueryFormatString, DestIndex));
                        break;
                }
            }
            else
            {
                output.Write("<span class=\"{1}\">{0}</span>", val, spanclass);
            }
        }

        private int _indent = 0;
        /// <summary>
        /// Nesting level for the hand-written layout. It never drops below zero, and each level
        /// adds two spaces.
        /// </summary>
        private int indent
        {
            get
            {
                return _indent;
            }
            set
            {
                _indent = value;
                if (_indent < 0) _indent = 0;
            }
        }

        private void NewLine(HtmlTextWriter output)
        {
            // Writes a line break without the writer's automatic tabs, which were zeroed in
            // Render.
            output.WriteLineNoTabs("");
        }

        private void NewLineDebug(HtmlTextWriter output)
        {
            NewLine(output);
        }

        private void NewLine(StringBuilder output)
        {
            // This overload appends CR LF and a backspace character, then two spaces per indent
            // level.
            output.Append("\r\n\b");
            output.Append(new string(' ', indent * 2));
        }

        private void NewLineDebug(StringBuilder output)
        {
            NewLine(output);
        }

        private void Indent(HtmlTextWriter output)
        {
            output.Write(new string(' ', indent * 2));
        }
        #endregion
        #region enums

        /// <summary>
        /// Stored in control state as its integer value: Postback is 0 and QueryString is 1.
        /// </summary>
        public enum NavigateModes
        {
            Postback,
            QueryString
        }

        void IPostBackEventHandler.RaisePostBackEvent(string eventArgument)
        {
            HyperGrid grid;
            // Only arguments of the form "p=value" are acted on, and anything else is ignored.
            string[] s = eventArgument.Split('=');
            // "p=3" selects page index 3, while "p=refresh" keeps the current page but still
            // notifies the grid and raises the event. A non-numeric value makes int.Parse throw.
            // The index is not range-checked here, but Render clamps it.
            if (s[0] == "p" && s.Length > 1)
            {
                //page number
                if (s[1].ToLower() != "refresh")
                    CurrentPageIndex = int.Parse(s[1]);
                // Looks up the grid by the stored ID from the page root, and skips the grid notice
                // if none is found.
                grid = FindControl<HyperGrid>(HyperGridControl);

                if (grid != null)
                    grid.SetChanged();
                
                OnPageChanged(new PageChangedEventArgs(CurrentPageIndex));
            }
        }
        #endregion

        #region find control

        public T FindControl<T>(string id) where T : Control
        {
            // Searches the whole page, starting from its root.
            return FindControl<T>(this.Page, id);
        }

        /// <summary>
        /// Depth-first search. A control of type T matches if its ClientID equals id, ignoring
        /// case, or ends with it, so "Grid1" matches "ctl00_Main_Grid1". The children of a
        /// non-matching T are not searched, only those of other controls.
        /// </summary>
        public static T FindControl<T>(Control startingControl, string id) where T : Control
        {
            // Search recursively until the item is found
            T rt = default(T);
            int cnt = startingControl.Controls.Count;
            if (cnt > 0)
            {
                for (int i = 0; i < cnt; ++i)
                {
                    Control c = startingControl.Controls[i];
                    if (c is T)
                    {
                        rt = startingControl.Controls[i] as T;

                        // Found? -> Done!
                        if (string.Compare(id, rt.ClientID, true) == 0 || rt.ClientID.EndsWith(id))
                            break;

                        // Not a match, reset the result
                        rt = default(T);
                    }
                    else
                    {
                        // Try to find it within the child
                        rt = FindControl<T>(c, id);
                        if (rt != null)
                            break;
                    }
                }
            }

            // Returns null when nothing matches.
            return rt;
        }
        #endregion
    }
}
