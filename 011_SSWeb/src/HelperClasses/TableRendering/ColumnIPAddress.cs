/*
 * Renders report cells holding IP addresses, optionally showing resolved host names in their
 * place. ModifyDataTable has to run before rendering. It resolves a limited set of distinct
 * addresses through the shared DnsCache and stores the results in an extra "<column>_resolved"
 * column of the same DataTable, which GetCellValue later reads. RenderCell writes quoted export
 * text, plain text, or an HTML cell whose link carries the raw address while the visible text may
 * be the host name.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Text;
using System.Web;
using RalveLia.Config.ConfigFiles;
using EvbeDex.Common;
using EvbeDex.Common.Utilities;
using SSWeb.HelperClasses.Reports;
using SSWeb.HelperClasses.Utility;

namespace SSWeb.HelperClasses.TableRendering
{
	public class ColumnIpAddress : ColumnBase
	{
		public bool ResolveIPs;

		public override void ModifyDataTable( DataTable dt, double othersRowValue )
		{
			if ( ResolveIPs )
			{
				try
				{
					// A configured value of -1 means every row, and 0 turns resolution off for
					// this column, so GetCellValue never reads the resolved column, which is then
					// not added.
					int ipsToResolve = AppConfigFile.Settings.DefaultNumberOfIPToResolve;
					if ( ipsToResolve == -1 )
						ipsToResolve = dt.Rows.Count;

					if ( ipsToResolve == 0 )
					{
						ResolveIPs = false;
						return;
					}

					//add a new column with the resolved values in it, named after this column with a "_resolved" suffix
					string newColumnName = ColumnName + "_resolved";
					var newTableColumn = new DataColumn { ColumnName = newColumnName, DataType = typeof( string ) };
					// This check stops a second call on the same table from adding a duplicate
					// column.
					if ( dt.Columns.IndexOf( newTableColumn.ColumnName ) == -1 )
						dt.Columns.Add( newTableColumn );

					//make a list of the distinct IP Addresses to resolve
					var ipsToLookup = new HashSet<string>();
					// Only the first ipsToResolve rows feed the lookup, and the HashSet drops
					// repeats. For example, a limit of 50 on 200 rows resolves at most 50 distinct
					// addresses.
					for ( int i = 0; i < ipsToResolve && i < dt.Rows.Count; i++ )
						ipsToLookup.Add( ( string ) dt.Rows[ i ][ ColumnName ] );

					//loop all IPs to resolve and add the resolved host name or still the ip address to the main data table
					Dictionary<string, string> iplist = DnsCache.Instance.ResolveList( ipsToLookup );
					// Every row is written, including rows past the limit; an address with no
					// entry in the result gets no host name and later falls back to the address
					// itself.
					foreach ( DataRow row in dt.Rows )
						row[ newColumnName ] = iplist.GetValueOrDefault( row[ ColumnName ].ToString() );
				}
				catch { }
			}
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

			sb.AppendFormat( "<td class='{0} ip'><div class='a'><a href='{2}'></a></div><div>{1}</div></td>\r\n", GetCssString( true ), GetCellValue( row, true ), HttpUtility.HtmlEncode( GetRawCellValue( row ) ) );
		}

		/// <summary>
		/// Output the ip address unformatted (raw)
		/// </summary>
		/// <param name="row"></param>
		/// <returns></returns>
		private string GetRawCellValue( DataRow row )
		{
			string Value;
			CopyValueAndCheckForSpecialText( val( row ).ToString(), out Value );
			return Value;
		}

		public override string GetCellValue( DataRow row, bool encode )
		{
			string Value;
			// When the base check flags special text, the copied value is kept without host-name
			// substitution or encoding.
			if ( !CopyValueAndCheckForSpecialText( val( row ).ToString(), out Value ) )
			{
				string newColumnName = ColumnName + "_resolved";
				if ( ResolveIPs && row[ newColumnName ] != null && row[ newColumnName ].ToString() != "" )
					Value = row[ newColumnName ].ToString();

				if ( encode )
				{
					// Encoding is undone for br tags so that line breaks in the value still
					// render.
					Value = HttpUtility.HtmlEncode( Value ).Replace( "&lt;br&gt;", "<br>" ).Replace( "&lt;BR&gt;", "<br>" );
				}
			}

			// Empty output falls back to the raw, unencoded cell value.
			if ( string.IsNullOrEmpty( Value ) )
			{
				Value = val( row ).ToString();
			}

			if ( Renderer.DeliveryFormat == ReportDeliveryFormat.EmailPlainText || IsExportFormat )
			{
				Value = Value.Replace( "</i>", "" ).Replace( "<i>", "" );
			}
			return Value;
		}
	}
}
