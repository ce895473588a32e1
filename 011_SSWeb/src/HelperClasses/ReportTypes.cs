/*
 * Declares the delivery formats that renderers branch on to choose HTML, plain-text or delimited
 * output, and the kinds of report, with Unknown pinned at 100.
 */
using System.Web.UI;
using EvbeDex.Web;
using EvbeDex.Common;
using RalveLia.Config;
using RalveLia;

namespace SSWeb.HelperClasses
{
	/// <summary>
	/// Summary description for ReportTypes.
	/// </summary>

	public enum ReportDeliveryFormat
	{
		Web,
		EmailHtml,
		EmailPlainText,
		ExportCommaSeparated,
		ExportTabDelimited
	} //reportDeliveryModes

	public enum ReportTypes
	{
		NotSet,
		ReportItem,
		Favorite,
		Custom,
		Standard,
		Interactive,
		Unknown = 100
	}

}
