using System;
using System.Data;

namespace SSWeb.HelperClasses.TableRendering
{
	/// <summary>
	/// A date column; the service sends dates as file times (UTC). The format "q" shows the quarter
	/// </summary>
	public class ColumnDate : ColumnBase
	{
		public string FormatString;

		public ColumnDate( string formatString )
		{
			FormatString = string.IsNullOrEmpty( formatString ) ? "d" : formatString;
		}

		public static string Get24HourTimeString( DateTime dt )
		{
			return dt.ToString( "HH:mm" );
		}

		public override string GetCellValue( DataRow row, bool encode )
		{
			object o = val( row );
			if ( !( o is long ) && !( o is DateTime ) )
				return base.GetCellValue( row, encode );

			DateTime dt = o is DateTime ? ( DateTime ) o : DateTime.FromFileTimeUtc( ( long ) o );
			if ( FormatString == "q" )
				return string.Format( "Q{0} {1}", ( dt.Month - 1 ) / 3 + 1, dt.Year );
			return dt.ToString( FormatString );
		}
	}
}
