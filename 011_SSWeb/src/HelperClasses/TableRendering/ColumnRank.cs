/*
 * Renders a "Rank" column whose value is the row's position rather than data from the row.
 * RenderCell stores the row counter before calling GetCellValue, which formats it with grouping
 * separators, so GetCellValue returns the last counter set. HTML cells add a trailing period, so
 * counter 1234 shows as "1,234." in an English culture.
 */
using System.Data;
using System.Text;
using EvbeDex.Common;
using SSWeb.HelperClasses.Reports;

namespace SSWeb.HelperClasses.TableRendering
{
	public class ColumnRank : ColumnBase
	{
		public ColumnRank()
		{
			ColumnName = "Rank";
			Align = ColumnAlignment.Right;
			CellClasses.Add( "rank" );
		}

		public override void RenderHeader( StringBuilder sb )
		{
			if ( IsExportFormat )
			{
				// Export headers double embedded quotes for CSV quoting and drop br tags.
				sb.AppendFormat( "\"{0}\"", ResourceManager.GetGlobalResourceStringNoReplaceIfNotPresent( HeaderResourceID ).Replace( "\"", "\"\"" ).Replace( "<br>", "" ) );
				return;
			}

			if ( Renderer.DeliveryFormat == ReportDeliveryFormat.EmailPlainText )
			{
				HeaderValue = ResourceManager.GetGlobalResourceStringNoReplaceIfNotPresent( HeaderResourceID ).Replace( "<br>", " " );
				sb.AppendFormat( "{0}", HeaderValue );
				return;
			}

			sb.AppendFormat( "<th class='{0}'>{1}</th>", GetCssString( true ), ResourceManager.GetGlobalResourceStringNoReplaceIfNotPresent( HeaderResourceID ) );
		}

		public override void RenderCell( StringBuilder sb, int rowCounter, DataRow row )
		{
			RowCounter = rowCounter;
			if ( IsExportFormat )
			{
				sb.AppendFormat( "\"{0}\"", GetCellValue( row, false ).Replace( "\"", "\"\"" ) );
				return;
			}

			if ( Renderer.DeliveryFormat == ReportDeliveryFormat.EmailPlainText )
			{
				string value = GetCellValue( row, false );
				sb.Append( value );
				return;
			}

			sb.AppendFormat( "<td class='{0}'>{1}.</td>\r\n", GetCssString( true ), GetCellValue( row, true ) );
		}

		public override string GetCellValue( DataRow row, bool encode )
		{
			return RowCounter.ToString( "N0" );
		}
	}
}
