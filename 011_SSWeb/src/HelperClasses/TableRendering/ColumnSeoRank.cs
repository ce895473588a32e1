/*
 * Shows a search ranking number, replacing non-positive values with a not-available text and
 * values above RankLimit with a greater-than text built from the limit. The private overload reads
 * the integer cell, and the public one applies encoding plus the plain-text and export clean-up.
 */
using System.Data;
using System.Web;
using RalveLia.Config.ConfigFiles;
using SSWeb.HelperClasses.Reports;
using EvbeDex.Common;
using EvbeDex.Common.Utilities;
using SSWeb.HelperClasses.TableRendering;
using SSWeb.HelperClasses.Utility;

namespace SSWeb.HelperClasses.TableRendering
{
	public class ColumnSeoRank : ColumnBase
	{
		public int RankLimit = -1;

		public ColumnSeoRank()
		{
			Align = ColumnAlignment.Right;
			ShowAverage = true;
			CellClasses.Add( "numeric" );
		}

		public override string GetCellValue( DataRow row, bool encode )
		{
			string value;
			if ( !CopyValueAndCheckForSpecialText( GetCellValue( row ), out value ) )
			{
				if ( encode ) value = HttpUtility.HtmlEncode( value ).Replace( "&lt;BR&gt;", "<BR>" );
			}

			if ( Renderer.DeliveryFormat == ReportDeliveryFormat.EmailPlainText || Renderer.DeliveryFormat == ReportDeliveryFormat.ExportCommaSeparated || Renderer.DeliveryFormat == ReportDeliveryFormat.ExportTabDelimited )
			{
				value = value.Replace( "</i>", "" ).Replace( "<i>", "" );
			}

			if ( Renderer.DeliveryFormat == ReportDeliveryFormat.ExportCommaSeparated || Renderer.DeliveryFormat == ReportDeliveryFormat.ExportTabDelimited )
			{
				value = value.Replace( ",", "" );
			}

			return value;
		}

		private string GetCellValue( DataRow row )
		{
			int val = ( int ) row[ ColumnName ];
			if ( val <= 0 )
			{
				return GlobalStrings.NA;
			}

			// A RankLimit of -1 means no limit. With RankLimit 50, a rank of 73 is shown through
			// GlobalStrings.GreaterThan with 50, while 50 itself is shown as a number.
			if ( RankLimit != -1 && val > RankLimit )
			{
				return string.Format( GlobalStrings.GreaterThan, RankLimit);
			}

			return val.ToString();
		}
	}
}
