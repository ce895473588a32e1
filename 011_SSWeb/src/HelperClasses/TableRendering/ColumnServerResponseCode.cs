/*
 * Shows a server response code as its localized description, looked up by the code, and falls back
 * to the numeric code when the lookup yields nothing. RenderCell quotes export values and removes
 * br tags from them, turns br tags into spaces for plain text, and writes a plain table cell for
 * HTML.
 */
using System.Data;
using System.Text;
using System.Web;
using EvbeDex.Common;
using EvbeDex.Common.Utilities;
using SSWeb.HelperClasses.Reports;

namespace SSWeb.HelperClasses.TableRendering
{
	public class ColumnServerResponseCode : ColumnBase
	{
		public override void RenderCell( StringBuilder sb, int rowCounter, DataRow row )
		{
			RowCounter = rowCounter;
			if ( IsExportFormat )
			{
				sb.AppendFormat( "\"{0}\"", GetCellValue( row, false ).Replace( "\"", "\"\"" ).Replace("<br>", "") );
				return;
			}

			if ( Renderer.DeliveryFormat == ReportDeliveryFormat.EmailPlainText )
			{
				string value = GetCellValue( row, false ).Replace( "<br>", " " );
				sb.Append( value );
				return;
			}

			sb.AppendFormat( "<td class='{0}'>{1}</td>\r\n", GetCssString(true), GetCellValue( row, true ) );
		}

		public override string GetCellValue( DataRow row, bool encode )
		{
			string value;
			if ( !CopyValueAndCheckForSpecialText( val( row ).ToString(), out value ) )
			{
				//The response code is shown by its localized description
				value = ResourceManager.GetGlobalResourceStringNoReplaceIfNotPresent( "@ResultCode_" + val( row ) );

				if ( encode ) value = HttpUtility.HtmlEncode( value );
			}

			// A code of 404 looks up "@ResultCode_404"; if that yields null or empty, "404" is
			// shown instead.
			if ( string.IsNullOrEmpty( value ) )
			{
				value = val( row ).ToString();
			}

			if ( Renderer.DeliveryFormat == ReportDeliveryFormat.EmailPlainText || IsExportFormat )
			{
				value = value.Replace( "</i>", "" ).Replace( "<i>", "" );
			}
			return value;
		}
	}
}
