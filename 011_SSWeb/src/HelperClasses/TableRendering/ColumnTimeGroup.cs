/*
 * Renders a time-bucket column whose header and cell text depend on Grouping. The cell holds a
 * long that stands for an hour, a weekday number or a file time, and the private GetCellValue
 * turns it into text. It returns an unknown text whenever the value cannot be converted. The
 * public overload adds encoding and removes italic tags for plain text and export.
 */
using System;
using System.Data;
using System.Text;
using System.Web;
using EvbeDex.Common;
using SSWeb.HelperClasses.Reports;

namespace SSWeb.HelperClasses.TableRendering
{
	public class ColumnTimeGroup : ColumnBase
	{
		public ColumnTimeGroupOption Grouping = ColumnTimeGroupOption.Daily;

		public override void RenderHeader( StringBuilder sb )
		{
			// Grouping decides the header resource before the base renders it, so a
			// HeaderResourceID set elsewhere is replaced for these five groupings.
			switch (Grouping )
			{
				case ColumnTimeGroupOption.HourOfDay:
					HeaderResourceID = "@HourOfDay";
					break;
				case ColumnTimeGroupOption.DayOfWeek:
					HeaderResourceID = "@DayOfWeek";
					break;
				case ColumnTimeGroupOption.Daily:
					HeaderResourceID = "@Daily";
					break;
				case ColumnTimeGroupOption.Weekly:
					HeaderResourceID = "@ReportHeader_WeekStarting";
					break;
				case ColumnTimeGroupOption.Monthly:
					HeaderResourceID = "@Month";
					break;
			}

			base.RenderHeader( sb );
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

			return value;
		}

		private string GetCellValue( DataRow row )
		{
			var val = ( long ) row[ ColumnName ];
			switch ( Grouping )
			{
				case ColumnTimeGroupOption.HourOfDay:
					try
					{
						DateTime now = DateTime.Now;
						// Only today's date supplies the day part. For example, 14 prints as 14:00
						// in the current culture's short time pattern, and a value outside 0 to 23
						// throws and yields Unknown.
						var time = new DateTime( now.Year, now.Month, now.Day, ( int ) val, 0, 0 );
						return time.ToString( "t" );
					}
					catch {}
					return GlobalStrings.Unknown;

				case ColumnTimeGroupOption.DayOfWeek:
					try
					{
						// 0 is Sunday through 6 for Saturday; any other value gives Unknown.
						switch ( val )
						{
							case 0:
								return GlobalStrings.Sunday;
							case 1:
								return GlobalStrings.Monday;
							case 2:
								return GlobalStrings.Tuesday;
							case 3:
								return GlobalStrings.Wednesday;
							case 4:
								return GlobalStrings.Thursday;
							case 5:
								return GlobalStrings.Friday;
							case 6:
								return GlobalStrings.Saturday;
						}
					}
					catch{}
					return GlobalStrings.Unknown;

				case ColumnTimeGroupOption.Daily:
				case ColumnTimeGroupOption.Weekly:
					try
					{
						// Daily and weekly values are read as UTC file times and printed as short
						// dates.
						var date = DateTime.FromFileTimeUtc( val );
						return date.ToString( "d" );
					}
					catch { }
					return GlobalStrings.Unknown;

				case ColumnTimeGroupOption.Monthly:
					try
					{
						return DateTime.FromFileTimeUtc( val ).ToString( "MMMM, yyyy" );
					}
					catch { }
					return GlobalStrings.Unknown;

				default:
					return GlobalStrings.Unknown;
			}
		}
	}
}
