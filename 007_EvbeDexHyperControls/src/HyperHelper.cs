using System.Web;
using System.Web.UI;
using System.Web.UI.WebControls;
using System.Web.UI.HtmlControls;

using EvbeDex.HyperControls;
using EvbeDex.Common; 

namespace EvbeDex.Web
{
	/// <summary>
	/// Class used to hold misc functionality for the HyperControl suite 
	/// </summary>
	public class HyperHelper {
		/// <summary>
		/// Sets up the default values for the pager controls 
		/// </summary>
		/// <param name="pager">pager javascript object to apply the resources to</param>
		public static void Setup(HyperPager pager) {
			// Only the first, last and total-format texts are localized; the arrow texts are fixed
			// HTML entities shared by every culture.
			pager.TextFirst				= ResourceManager.GetGlobalResourceString("HyperPager_First");
			pager.TextPreviousGroup		= "&lt;&lt;";
			pager.TextPreviousPage		= "&lt;";
			// The total text is a format string from resources, so its placeholders must match
			// what the pager fills in.
			pager.TextTotalFormatString	= ResourceManager.GetGlobalResourceString("HyperPager_TotalFormatString");
			pager.TextNextPage			= "&gt;";
			pager.TextNextGroup			= "&gt;&gt;";
			pager.TextLast				= ResourceManager.GetGlobalResourceString("HyperPager_Last");
		}
	}
}
