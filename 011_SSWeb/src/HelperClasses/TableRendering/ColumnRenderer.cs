/*
 * Static helpers that turn a report item into an ordered array of column objects and then write
 * table rows through them in the renderer's delivery format. Build maps each configured column's
 * render engine to a column class and fills in the name, header resource, totals, units and sort
 * direction, with an optional rank column placed first. InitializeColumns then tags the outer
 * columns with CSS classes for HTML output. RenderRow and RenderBlankRow walk the columns for each
 * row; every column writes its own cell while the helpers supply the row markup or separators.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Globalization;
using System.Linq;
using System.Text;
using System.Web.UI.WebControls;
using RalveLia.Config.ConfigFiles;
using RalveLia.Config.V3;
using SSWeb.HelperClasses.Reports;
using EvbeDex.Common;
using SSWeb.HelperClasses.TableRendering;

namespace SSWeb.HelperClasses.TableRendering
{
	/// <summary>
	/// Static methods to help with rendering columns
	/// </summary>
	public static class ColumnRenderer
	{
		public static void RenderBlankRow( ReportRendererBase renderer, IEnumerable<ColumnBase> cols, StringBuilder sb )
		{
			// The blank row spans all visible columns, and the floor of 1 keeps colspan valid when
			// no column is visible.
			int TotalVisibleCols = cols.Sum( col => col.VisibleColumns );

			if ( TotalVisibleCols == 0 )
				TotalVisibleCols = 1;

			if ( renderer.DeliveryFormat == ReportDeliveryFormat.EmailHtml || renderer.DeliveryFormat == ReportDeliveryFormat.Web )
				sb.AppendFormat( "<tr><td colspan='{0}'>&nbsp;</td></tr>\r\n", TotalVisibleCols );
			else
				sb.Append( " \r\n" );
		}

		public static void InitializeColumns( ReportRendererBase renderer, ColumnBase[] cols )
		{
			if ( renderer.DeliveryFormat == ReportDeliveryFormat.EmailHtml || renderer.DeliveryFormat == ReportDeliveryFormat.Web )
			{
				//Modify the first and last columns to have the new CSS classes
				for ( int i = 0; i < cols.Length; i++ )
				{
					// Only HTML output needs the edge classes. A single column gets only "lc",
					// because the last-column test sits in an else branch.
					if ( i == 0 ) cols[ i ].CellClasses.Add( "lc" );
					else if ( i == ( cols.Length - 1 ) ) cols[ i ].CellClasses.Add( "rc" );
				}
			}
		}

		/// <summary>
		/// Render a table row given the data
		/// </summary>
		/// <param name="renderer">The <see cref="ReportRendererBase"/> that is rendering this data</param>
		/// <param name="cols">The column list</param>
		/// <param name="sb">The string builder to render to</param>
		/// <param name="row">The data</param>
		/// <param name="rowCounter">The current row</param>
		public static void RenderRow( ReportRendererBase renderer, IEnumerable<ColumnBase> cols, StringBuilder sb, DataRow row, int rowCounter )
		{
			string altRow = "";
			// Even counters get the alternate-row class, so row 2 is striped and rows 1 and 3 are
			// not.
			if ( rowCounter % 2 == 0 ) altRow = "class=\"alt\"";
			// HTML formats render table markup; plain text e-mails and exports are rendered as delimited text
			if ( renderer.DeliveryFormat == ReportDeliveryFormat.EmailHtml || renderer.DeliveryFormat == ReportDeliveryFormat.Web )
			{
				sb.AppendFormat( "<tr {0}>\r\n", altRow );
				foreach ( ColumnBase col in cols )
				{
					col.RenderCell( sb, rowCounter, row );
					sb.Append( "\r\n" );
				}
				sb.Append( "</tr>\r\n" );
			}
			else if ( renderer.DeliveryFormat == ReportDeliveryFormat.EmailPlainText )
			{
				// Plain-text rows join cells with a comma and a space, with no separator before
				// the first cell.
				int col = 0;
				foreach ( ColumnBase colBase in cols )
				{
					col++;
					if ( col != 1 )
						sb.Append( ", " );

					colBase.RenderCell( sb, rowCounter, row );
				}

				sb.Append( "\r\n" );
			}
			else if ( renderer.DeliveryFormat == ReportDeliveryFormat.ExportCommaSeparated )
			{
				// CSV rows put a bare comma between cells; the export branches of the columns
				// shown here wrap their own values in quotes.
				int col = 0;
				foreach ( ColumnBase colBase in cols )
				{
					if ( col == 0 )
						col = 1;
					else
						sb.Append( "," );

					colBase.RenderCell( sb, rowCounter, row );
				}

				sb.Append( "\r\n" );
			}
			else if ( renderer.DeliveryFormat == ReportDeliveryFormat.ExportTabDelimited )
			{
				// Tab-delimited rows differ from CSV only in the separator. Any other delivery
				// format writes nothing.
				int col = 0;
				foreach ( ColumnBase colBase in cols )
				{
					if ( col == 0 )
						col = 1;
					else
						sb.Append( "\t" );

					colBase.RenderCell( sb, rowCounter, row );
				}

				sb.Append( "\r\n" );
			}
		}

		private static PageAlias[] GetPageAliases( ColumnRendererBuildArgs args )
		{
			// Without a site or its settings no aliases apply, so columns get an empty array
			// rather than null.
			if ( args.site == null )
				return new PageAlias[ 0 ];

			var settings = args.site.GetSiteSettings();
			
			return settings == null ? new PageAlias[0] : settings.pageAliasList.ToArray();
		}

		private static string GetDomainUrl( ColumnRendererBuildArgs args )
		{
			// Returns an empty domain when the site or its settings are absent.
			if ( args.site == null )
				return "";

			var siteSettings = args.site.GetSiteSettings();
			if ( siteSettings != null )
				return siteSettings.DomainUrl;
			return "";
		}

		/// <summary>
		/// Build an array of Column objects based on the ReportItem settings
		/// </summary>
		/// <param name="renderer">The <see cref="ReportRendererBase"/> that is building the table</param>
		/// <param name="ri">The report item that will be used to build the column objects</param>
		/// <param name="args">A <see cref="ColumnRendererBuildArgs"/> object with relevant params</param>
		/// <returns>Array of column objects</returns>
		public static ColumnBase[] Build( ReportRendererBase renderer, ReportItem ri, ColumnRendererBuildArgs args )
		{
			List<ColumnBase> cols = new List<ColumnBase>();

			if ( ri.ShowRank )
				cols.Add( new ColumnRank { Renderer = renderer } );

			// With no user, percentages are shown by default.
			bool showPercentagesInReportColumns = args.user == null || args.user.ShowPercentagesInReportColumns; 

			string delimitedOrderBy = args.rri.TheReportSettings.OrderBy ?? "";
			// OrderBy holds a column name optionally followed by a direction. For example, "Hits
			// desc" yields column "Hits" in descending order, while "Hits" alone sorts ascending.
			string delimitedOrderByColumn = delimitedOrderBy.Split( new[] { ' ' } )[ 0 ];
			bool delimitedOrderByDesc = delimitedOrderBy.ContainsInvariant( " desc" );

			foreach ( TableColumn tc in ri.TableColumns )
			{
				ColumnBase col;
				ColumnBase secondColumn = null;
				// The engine name is upper-cased to match the enum members, and Enum.Parse throws
				// on a name that matches none of them.
				var renderEngine = ( TableColumn.ColumnTypes ) Enum.Parse( typeof( TableColumn.ColumnTypes ), tc.RenderEngine.ToUpper( CultureInfo.InvariantCulture ) );
				switch ( renderEngine )
				{
					case TableColumn.ColumnTypes.DURATION:
						col = new ColumnTimeSpan( false );
						break;
					case TableColumn.ColumnTypes.GROUP:
						// Grouped rows use a date column whose format follows the report's
						// grouping; an unrecognised grouping shows the short date.
						switch ( args.rri.TheReportSettings.GroupBy.ToLowerInvariant() )
						{
							case "hourly":
								col = new ColumnDate( "t" );
								break;
							case "weekly":
								col = new ColumnDate( "d" );
								break;
							case "monthly":
								col = new ColumnDate( "MMMM, yyyy" );
								break;
							case "quarterly":
								col = new ColumnDate( "q" );
								break;
							case "dayofweek":
								col = new ColumnDate( "dddd" );
								break;
							default:
								col = new ColumnDate( "d" );
								break;
						}
						break;
					case TableColumn.ColumnTypes.DATE:
					case TableColumn.ColumnTypes.DATE_DATE:
					case TableColumn.ColumnTypes.DATE_MONTH:
					case TableColumn.ColumnTypes.DATE_HOUROFDAY:
						col = new ColumnDate( tc.DateFormatStringLong );
						break;
					case TableColumn.ColumnTypes.PERCENTAGE:
						col = new ColumnPercentage { DecimalsToShow = 2 };
						break;
					case TableColumn.ColumnTypes.DATETIME:
						col = new ColumnDate( "G" );
						break;
					case TableColumn.ColumnTypes.STRING:
						col = new ColumnCounter( false, false ) { Align = ColumnAlignment.Left };
						break;
					case TableColumn.ColumnTypes.SIZE:
						col = new ColumnBandwidth( showPercentagesInReportColumns, false, ColumnBandwidth.BandwidthTypes.Mb );
						break;
					case TableColumn.ColumnTypes.NUMBER:
						col = new ColumnCounter( showPercentagesInReportColumns, false );
						break;
					case TableColumn.ColumnTypes.STAT:
						col = new ColumnCounter( false, false );
						break;
					case TableColumn.ColumnTypes.STATCLICKABLE:
						col = new ColumnCounter( false, true );
						break;
					case TableColumn.ColumnTypes.PAGE:
						col = new ColumnUrl( false, GetPageAliases( args ), GetDomainUrl( args ) );
						break;
					case TableColumn.ColumnTypes.HOST:
						col = new ColumnString( GetPageAliases( args ) );
						break;
					case TableColumn.ColumnTypes.URL:
						col = new ColumnUrl( true, GetPageAliases( args ), GetDomainUrl( args ) );
						break;
					case TableColumn.ColumnTypes.RESULT_CODE:
						col = new ColumnServerResponseCode();
						break;
					case TableColumn.ColumnTypes.IP_NUMBER:
					case TableColumn.ColumnTypes.IP_ADDRESS:
						// Host-name resolution is enabled only for a known user who has it turned
						// on.
						col = new ColumnIpAddress { ResolveIPs = args.user != null && args.user.ResolveIPs };
						break;
					case TableColumn.ColumnTypes.SEO_RANK:
						ConfigSiteSettings settings = args.site != null ? args.site.GetSiteSettings() : null;
						// A limit of -1 tells ColumnSeoRank to show every rank as a number.
						col = new ColumnSeoRank { RankLimit = settings != null ? settings.SeoMaxRankingToRetrieve : -1 };
						break;
					case TableColumn.ColumnTypes.REFERERRALHOST:
						col = new ColumnString( GetPageAliases( args ) ) { UseNA = true };
						break;
					default:
						col = new ColumnString( GetPageAliases( args ) );
						break;
				}
				col.Renderer = renderer;
				col.ColumnName = tc.ColumnID;
				// Header text comes from a resource keyed on the configured header ID, or on the
				// column ID when none is given.
				if ( tc.HeaderResourceID != "" )
					col.HeaderResourceID = "@ReportHeader_" + tc.HeaderResourceID;
				else
					col.HeaderResourceID = "@ReportHeader_" + tc.ColumnID;

				// A configured total turns on both the average and the total for the column.
				if ( tc.ShowTotal )
					col.ShowAverage = true;
				if ( tc.ShowTotal )
					col.ShowTotal = true;

				col.Units = tc.Units;

				// Only the column matching the OrderBy column gets a sort direction.
				if ( col.ColumnName.EqualsInvariant( delimitedOrderByColumn ) )
					col.SortDirection = delimitedOrderByDesc ? SortDirection.Descending : SortDirection.Ascending;
				cols.Add( col );

				if ( secondColumn != null )
					cols.Add( secondColumn );
			}
			return cols.ToArray();
		}
	}
}
