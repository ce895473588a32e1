/*
 * Renders a numeric column and, when ShowPercentage is set, a second cell with each row's share of
 * the column total. ModifyDataTable has to run before rendering, because it fills Total from every
 * row plus the value grouped as "other", and GetPercentageValue divides by Total. RenderCell
 * writes the base cell first, then the percentage in the form the renderer's delivery format
 * needs: a quoted value after a tab or comma for export, ", value" for plain-text email, or an
 * extra HTML td.
 */
using System;
using System.Data;
using System.Text;

namespace SSWeb.HelperClasses.TableRendering
{
	/// <summary>
	/// A numeric column, optionally followed by a cell with its share of the column total
	/// </summary>
	public class ColumnCounter : ColumnBase
	{
		public bool ShowPercentage;
		public bool Clickable;
		protected double Total;

		public ColumnCounter( bool showPercentage, bool clickable )
		{
			ShowPercentage = showPercentage;
			Clickable = clickable;
			Align = ColumnAlignment.Right;
			CellClasses.Add( "numeric" );
		}

		public override int VisibleColumns
		{
			get { return ShowPercentage ? 2 : 1; }
		}

		public override void ModifyDataTable( DataTable dt, double othersRowValue )
		{
			// The rows shown and those the service grouped as "other"
			Total = othersRowValue;
			foreach ( DataRow row in dt.Rows )
				Total += NumericValue( row );
		}

		protected double NumericValue( DataRow row )
		{
			object o = val( row );
			double d;
			return o is string ? ( double.TryParse( ( string ) o, out d ) ? d : 0 ) : Convert.ToDouble( o );
		}

		protected virtual string FormatValue( double value )
		{
			// Export keeps full precision in invariant culture, so 1234.5 stays "1234.5"; on
			// screen "N0" rounds and groups it, giving "1,235" in an English culture.
			return IsExportFormat ? value.ToString( System.Globalization.CultureInfo.InvariantCulture ) : value.ToString( "N0" );
		}

		public override string GetCellValue( DataRow row, bool encode )
		{
			object o = val( row );
			if ( o is string && CheckForSpecialText( ( string ) o ) )
				return base.GetCellValue( row, encode );
			// Special text and non-numeric strings keep the base rendering rather than being shown
			// as 0.
			if ( o is string && !double.TryParse( ( string ) o, out _ ) )
				return base.GetCellValue( row, encode );
			return FormatValue( NumericValue( row ) );
		}

		public string GetPercentageValue( DataRow row )
		{
			// For example, a value of 25 with a Total of 200 gives "12.50%"; a Total of 0 or below
			// gives "-" and avoids dividing by zero.
			return Total > 0 ? ( NumericValue( row ) / Total * 100 ).ToString( "n2" ) + "%" : "-";
		}

		public override void RenderCell( StringBuilder sb, int rowCounter, DataRow row )
		{
			base.RenderCell( sb, rowCounter, row );
			if ( !ShowPercentage )
				return;
			if ( IsExportFormat )
				sb.Append( Renderer.DeliveryFormat == Reports.ReportDeliveryFormat.ExportTabDelimited ? "\t" : "," ).AppendFormat( "\"{0}\"", GetPercentageValue( row ) );
			else if ( Renderer.DeliveryFormat == Reports.ReportDeliveryFormat.EmailPlainText )
				sb.Append( ", " ).Append( GetPercentageValue( row ) );
			else
				sb.AppendFormat( "<td class='{0} pct'>{1}</td>", GetCssString( false ), GetPercentageValue( row ) );
		}
	}
}
