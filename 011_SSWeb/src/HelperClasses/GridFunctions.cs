using System;
using System.Text;
using System.Web.UI;
using System.Web.UI.WebControls;
using System.Web;

using EvbeDex.Web.Controls;

namespace SSWeb.HelperClasses
{
	/// <summary>
    /// Summary description for GridFunctions.
    /// </summary>
    public class GridFunctions
    {
        #region Constructors

        private GridFunctions()
        {
        }

        #endregion
		
		#region Datagrid Functions
		
		/// <summary>
        ///  This method retrieves an HTML string for a datagrid pager.
        /// </summary>
        /// <param name="page">The page it will be returning to</param>
        /// <param name="thisURL">thisURL is a string used to format the link to a new page. Example: "expandgroup.aspx?g=" + Global.URLEncode(rptName) + "&q=" + Global.URLEncode(query) + "&p={0}"</param>
        /// <param name="PageNumber">The current page number</param>
        /// <param name="Pages">The total number of pages.</param>
        /// <returns></returns>
        public static string GetPagerText(CustomPage page, string thisURL, int PageNumber, int Pages)
        {
            StringBuilder retStr = new StringBuilder(2000);
            
            //first link
            if(PageNumber > 0)
                retStr.AppendFormat("<a class=\"datagridheader\" href=\"{0}\">{1}</a>&nbsp; ", string.Format(thisURL, 0), page.GlobalString("@FirstPage"));
            else
                retStr.AppendFormat("{0}&nbsp; ", page.GlobalString("@FirstPage"));
            
            //previous 10 link
            if (PageNumber >= 10)
                retStr.AppendFormat("<a class=\"datagridheader\" href=\"{0}\">&lt;&lt;</a> ", string.Format(thisURL, PageNumber - 10));
            else
                retStr.Append("&lt;&lt; ");

            //page1 page2 ... page9 page10
            int pageMin = PageNumber;
            int pageMax = PageNumber;
            // Integer division snaps to the start of the block of 10; with PageNumber 23 and Pages
            // 27 this gives pageMin 20 and pageMax 26, shown as 21 to 27.
            pageMin = (pageMin / 10) * 10;
            // Capped at Pages - 1 so the last block stops at the final page.
            pageMax = Convert.ToInt32(Math.Min(pageMin + 9, Pages - 1));
            for (int i = pageMin; i <= pageMax; i++)
            {
                //highlight current page
                if (PageNumber == i)
                    retStr.AppendFormat("<a class=\"datagridheadercurrent\" href=\"#\" onclick=\"return false\">{0}</a> ", i + 1);
                else
                    retStr.AppendFormat("<a class=\"datagridheader\" href=\"{0}\">{1}</a> ", String.Format(thisURL, i), i + 1);
            }
            
            //next 10 link
            if (pageMax < Pages - 1)
                retStr.AppendFormat(" <a class=\"datagridheader\" href=\"{0}\">&gt;&gt;</a>", String.Format(thisURL, Convert.ToInt32(Math.Min(PageNumber + 10, Pages - 1))));
            else
                retStr.Append(" &gt;&gt;");

            //last link
            if (PageNumber < Pages - 1)
                retStr.AppendFormat(" &nbsp;<a class=\"datagridheader\" href=\"{0}\">{1}</a>", String.Format(thisURL, Pages - 1), page.GlobalString("@LastPage"));
            else
                retStr.AppendFormat(" &nbsp;{0}", page.GlobalString("@LastPage"));

            return retStr.ToString();
        }
		
		/// <summary>
        ///  This method retrieves an HTML string for a datagrid pager. HoverGrid edition.
        /// </summary>
        public static string GetPagerText(CustomPage page, HoverGrid dgMain, string thisURL)
        {
            // Passes the grid's zero-based CurrentPageIndex and PageCount as the page number and
            // total.
            return GetPagerText(page, thisURL, dgMain.CurrentPageIndex, dgMain.PageCount);
        }

        #endregion
    }
}
