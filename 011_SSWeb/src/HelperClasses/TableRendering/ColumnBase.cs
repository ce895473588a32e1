using System;
using System.Collections.Generic;
using System.Data;
using System.Text;
using System.Web;
using System.Web.UI.WebControls;
using EvbeDex.Common;
using SSWeb.HelperClasses.Reports;

namespace SSWeb.HelperClasses.TableRendering
{
	/// <summary>
	/// The base of every report table column: header, cell and the format it renders to
	/// </summary>
	public abstract class ColumnBase
	{
		public ReportRendererBase Renderer;
		public string ColumnName = "";
		public string HeaderResourceID = "";
		public string HeaderValue = "";
		public string Units = "";
		public bool ShowAverage;
		public bool ShowTotal;
		public int MinWidth;
		public ColumnAlignment Align = ColumnAlignment.Left;
		public SortDirection? SortDirection;
		public readonly List<string> CellClasses = new List<string>();
		protected int RowCounter;

		/// <summary>
		/// The number of table cells this column renders per row
		/// </summary>
		public virtual int VisibleColumns
		{
			get { return 1; }
		}

		protected bool IsExportFormat
		{
			get { return Renderer != null && ( Renderer.DeliveryFormat == ReportDeliveryFormat.ExportCommaSeparated || Renderer.DeliveryFormat == ReportDeliveryFormat.ExportTabDelimited ); }
		}

		protected object val( DataRow row )
		{
			object o = row[ ColumnName ];
			return o == DBNull.Value ? "" : o is string ? NamePlaceholder( ( string ) o ) : o;
		}

		/// <summary>
		/// The service's placeholder ids (no referrer, no user agent, unknown, spiders) as the resource tokens of the names
		/// that the report data (ReportDataPoint) gives them; any other value as it is
		/// </summary>
		public static string NamePlaceholder( string value )
		{
			switch ( value )
			{
				case "21C077A7A4A14016825A775187E5D0D0": return "@NoReferrer";
				case "49DF74070B8A4afc9BDEDFF2A48E5451": case "BC64A5A6276440f6AF7830FA776D157C": return "@NoUserAgent";
				case "32AAA9623EC348afB5AF8ECE5B7D452D": return "@Unknown";
				case "41406E01F8614e7eB2AE456551D96204": return "@BotSpider";
			}
			return value;
		}

		/// <summary>
		/// Values the service sends as resource tokens ("@Id" or "~Id") are shown in italics as their resource text
		/// </summary>
		/// <returns>true when the value was such a token</returns>
		public static bool CopyValueAndCheckForSpecialText( string value, out string result )
		{
			result = value ?? "";
			if ( !CheckForSpecialText( result ) )
				return false;
			result = "<i>" + ResourceManager.GetGlobalResourceStringNoReplaceIfNotPresent( result ) + "</i>";
			return true;
		}

		public static bool CheckForSpecialText( string value )
		{
			return !string.IsNullOrEmpty( value ) && value.Length > 1 && ( value[ 0 ] == '@' || value[ 0 ] == '~' );
		}

		public string GetCssString( bool includeCellClasses = true )
		{
			string css = Align == ColumnAlignment.Right ? "ar" : Align == ColumnAlignment.Center ? "ac" : "al";
			if ( SortDirection.HasValue )
				css += " sorted";
			if ( includeCellClasses && CellClasses.Count > 0 )
				css += " " + string.Join( " ", CellClasses.ToArray() );
			return css;
		}

		/// <summary>
		/// Change the result table before rendering (add derived columns); othersRowValue is the grand total of the column
		/// </summary>
		public virtual void ModifyDataTable( DataTable dt, double othersRowValue )
		{
		}

		public virtual void RenderHeader( StringBuilder sb )
		{
			RenderFormatHeader( sb, ResourceManager.GetGlobalResourceStringNoReplaceIfNotPresent( HeaderResourceID ) );
		}

		public virtual void RenderFormatHeader( StringBuilder sb, string headerText )
		{
			if ( IsExportFormat )
			{
				sb.AppendFormat( "\"{0}\"", headerText.Replace( "\"", "\"\"" ).Replace( "<br>", "" ) );
				return;
			}

			if ( Renderer.DeliveryFormat == ReportDeliveryFormat.EmailPlainText )
			{
				HeaderValue = headerText.Replace( "<br>", " " );
				sb.Append( HeaderValue );
				return;
			}

			sb.AppendFormat( "<th class='{0}' colspan='{2}'>{1}</th>", GetCssString( true ), headerText, VisibleColumns );
		}

		public virtual void RenderCell( StringBuilder sb, int rowCounter, DataRow row )
		{
			RowCounter = rowCounter;
			if ( IsExportFormat )
			{
				sb.AppendFormat( "\"{0}\"", GetCellValue( row, false ).Replace( "\"", "\"\"" ) );
				return;
			}

			if ( Renderer.DeliveryFormat == ReportDeliveryFormat.EmailPlainText )
			{
				sb.Append( GetCellValue( row, false ) );
				return;
			}

			sb.AppendFormat( "<td class='{0}'>{1}</td>", GetCssString( true ), GetCellValue( row, true ) );
		}

		public virtual string GetCellValue( DataRow row, bool encode )
		{
			string value;
			if ( !CopyValueAndCheckForSpecialText( val( row ).ToString(), out value ) && encode )
				value = HttpUtility.HtmlEncode( value ).Replace( "&lt;br&gt;", "<br>" ).Replace( "&lt;BR&gt;", "<br>" );
			if ( Renderer != null && ( Renderer.DeliveryFormat == ReportDeliveryFormat.EmailPlainText || IsExportFormat ) )
				value = value.Replace( "</i>", "" ).Replace( "<i>", "" );
			return value;
		}
	}
}
