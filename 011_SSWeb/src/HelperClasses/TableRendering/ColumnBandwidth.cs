/*
 * Scales a byte count to the unit chosen for the column and formats it for the page or for an
 * export.
 */
using System.Globalization;

namespace SSWeb.HelperClasses.TableRendering
{
	/// <summary>
	/// A byte count shown in the chosen unit
	/// </summary>
	public class ColumnBandwidth : ColumnCounter
	{
		public enum BandwidthTypes
		{
			Bytes,
			Kb,
			Mb,
			Gb
		}

		public BandwidthTypes BandwidthType;

		public ColumnBandwidth( bool showPercentage, bool clickable, BandwidthTypes bandwidthType ) : base( showPercentage, clickable )
		{
			BandwidthType = bandwidthType;
		}

		protected override string FormatValue( double value )
		{
			// The unit's position in the enum is the power of 1024: Mb is 2, so 5242880 bytes
			// gives 5.
			double v = value / System.Math.Pow( 1024, ( int ) BandwidthType );
			// Exports use the invariant culture with at most two decimals; the page uses the
			// current culture's grouping, with whole numbers for bytes and two decimals for the
			// other units.
			return IsExportFormat ? v.ToString( "0.##", CultureInfo.InvariantCulture ) : v.ToString( BandwidthType == BandwidthTypes.Bytes ? "N0" : "N2" );
		}
	}
}
