using System;
using System.Drawing;

namespace EvbeDex.Common.Graphics
{
	/// <summary>
	/// Colour changes in hue, saturation and lightness.
	/// </summary>
	public static class ColorHSL
	{
		/// <summary>
		/// Shifts the hue by hueDegrees and adds saturationPercent and lightnessPercent (each kept
		/// within 0 to 100) to the colour; alpha is kept.
		/// </summary>
		public static Color AdjustHSL(Color color, int hueDegrees, int saturationPercent, int lightnessPercent)
		{
			double h = (color.GetHue() + hueDegrees) % 360;
			if (h < 0) h += 360;
			double s = Clamp(color.GetSaturation() + saturationPercent / 100.0);
			double l = Clamp(color.GetBrightness() + lightnessPercent / 100.0);

			double c = (1 - Math.Abs(2 * l - 1)) * s;
			double x = c * (1 - Math.Abs(h / 60 % 2 - 1));
			double m = l - c / 2;
			double r, g, b;
			if (h < 60) { r = c; g = x; b = 0; }
			else if (h < 120) { r = x; g = c; b = 0; }
			else if (h < 180) { r = 0; g = c; b = x; }
			else if (h < 240) { r = 0; g = x; b = c; }
			else if (h < 300) { r = x; g = 0; b = c; }
			else { r = c; g = 0; b = x; }
			return Color.FromArgb(color.A, ToByte(r + m), ToByte(g + m), ToByte(b + m));
		}

		private static double Clamp(double v)
		{
			return v < 0 ? 0 : v > 1 ? 1 : v;
		}

		private static int ToByte(double v)
		{
			return (int)Math.Round(Clamp(v) * 255);
		}
	}
}
