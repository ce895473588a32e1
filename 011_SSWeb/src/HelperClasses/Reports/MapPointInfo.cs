/*
 * Holds one map point's name, value and colours, and turns the value into a short label: a number,
 * the caller's thousands, millions or billions suffix, then "+". GetValueAsString is meant to be
 * called point after point with one shared lastValue. It picks the fewest decimal places that tell
 * this value apart from the previous one at the same scale, then stores this value for the next
 * call. FormatNumberNoRounding cuts the digits in the current culture, truncating instead of
 * rounding.
 */
using System;
using System.Drawing;
using System.Drawing.Imaging;
using System.Globalization;
using EvbeDex.Web;

using EvbeDex.Common.ExtensionMethods;

namespace SSWeb.HelperClasses.Reports
{
    /// <summary>
    /// A class representing a single point on a map.
    /// </summary>
    internal class MapPointInfo
    {
        #region Properties
        public string PointName { get; set; }
        public long PointValue { get; set; }
        public Color SourceColor { get; set; }
        public Color DestColor { get; set; }
        public string NumberFormatted { get; set; }
        #endregion

        /// <summary>
        /// lastValue is read and then overwritten with PointValue, so the order of calls over the
        /// points decides each label's precision.
        /// </summary>
        public string GetValueAsString(string thousands, string millions, string billions, ref long lastValue)
        {
            int numberPlaces = 0;

            // Try to decide how many decimal places
            while (true)
            {
                // Scale this value to below 1000 and remember the divisor used; for example 1,250
                // gives divisor 1000 and 1.25.
                int divisor = 1;
                double thisValue = PointValue;
                if (thisValue >= 1000 * 1000 * 1000)
                {
                    divisor = 1000000000;
                    thisValue = PointValue / (1000.00 * 1000.00 * 1000.00);
                }
                if (thisValue >= 1000 * 1000)
                {
                    divisor = 1000000;
                    thisValue = PointValue / (1000.00 * 1000.00);
                }
                if (thisValue >= 1000)
                {
                    divisor = 1000;
                    thisValue = PointValue / 1000.00;
                }

                int lastDivisor = 1;
                double lastThisValue = lastValue;
                if (lastThisValue >= 1000 * 1000 * 1000)
                {
                    lastDivisor = 1000000000;
                    lastThisValue = lastValue / (1000.00 * 1000.00 * 1000.00);
                }
                if (lastThisValue >= 1000 * 1000)
                {
                    lastDivisor = 1000000;
                    lastThisValue = lastValue / (1000.00 * 1000.00);
                }
                if (lastThisValue >= 1000)
                {
                    lastDivisor = 1000;
                    lastThisValue = lastValue / 1000.00;
                }

                // Values at different scales, or equal values, get no decimals; otherwise places
                // grow until the truncated texts differ. Example with a dot separator: last 1,200
                // and this 1,250 compare "1" with "1", then "1.2" with "1.2", then "1.25" with
                // "1.20", ending at 2 places.
                if(lastDivisor != divisor || thisValue == lastThisValue)
                    break;
                
                string thisFormat = FormatNumberNoRounding(thisValue, numberPlaces);
                string lastFormat = FormatNumberNoRounding(lastThisValue, numberPlaces);
                if(thisFormat != lastFormat)
                    break;

                numberPlaces++;
            }

            lastValue = PointValue;

            if (PointValue >= 1000 * 1000 * 1000)
            {
                return FormatNumberNoRounding(PointValue / (1000.00 * 1000.00 * 1000.00), numberPlaces) + billions + "+";
            }
            if (PointValue >= 1000 * 1000)
            {
                return FormatNumberNoRounding(PointValue / (1000.00 * 1000.00), numberPlaces) + millions + "+";
            }
            if (PointValue >= 1000)
            {
                return FormatNumberNoRounding(PointValue / 1000.00, numberPlaces) + thousands + "+";
            }

            // Values under 1000 get no unit suffix, only the trailing plus.
            return FormatNumberNoRounding(PointValue, numberPlaces) + "" + "+";
        }

        private string FormatNumberNoRounding(double val, int positions)
        {
            string result;

            // "n9" gives group separators and nine decimals, so cutting this text never rounds;
            // 1234.5678 with 2 positions becomes "1,234.56" in a culture using comma and dot.
            string raw = val.ToString("n9");
            int decimalOffset = raw.IndexOf(CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator);
            if (decimalOffset == -1)
            {
                result = raw;
            }
            else
            {
                int keepOffset = decimalOffset + CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator.Length + positions;
                result = keepOffset > raw.Length ? raw : raw.Substring(0, keepOffset);
            }

            // With zero positions the cut leaves a bare separator, as in "1.", which is dropped
            // here.
            if (result.EndsWith(CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator))
                result = result.Substring(0, result.Length - CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator.Length);

            return result;
        }
    }
}
