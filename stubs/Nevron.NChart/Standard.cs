// Stand-in for the Nevron.Standard types the callers in this tree use (outside Nevron chart
// assemblies): fills, lines, frames and text settings.
using System.Drawing;
using Nevron.GraphicsCore;

namespace Nevron.Standard
{
    public class NFillEffect
    {
        public NFillEffect()
        {
        }

        public NFillEffect(Color color)
        {
            SetSolidColor(color);
        }

        /// <summary>Empty when nothing was set.</summary>
        public Color Color { get; private set; }

        /// <summary>The end color of a gradient, or the same as Color.</summary>
        public Color EndColor { get; private set; }

        public void SetSolidColor(Color color)
        {
            Color = color;
            EndColor = color;
        }

        /// <summary>
        /// Style and variant are ignored in this stub, and CreateBrush always draws a
        /// forward-diagonal gradient from start to end, whereas Nevron Chart draws the gradient
        /// style and variant that were asked for.
        /// </summary>
        public void SetGradient(GradientStyle style, GradientVariant variant, Color start, Color end)
        {
            Color = start;
            EndColor = end;
        }

        /// <summary>0 is opaque, 100 transparent.</summary>
        public void SetTransparencyPercent(float percent)
        {
            Color baseColor = Color.IsEmpty ? Color.White : Color;
            Color = Color.FromArgb((int)(255 * (100 - percent) / 100), baseColor);
            EndColor = Color;
        }

        internal Brush CreateBrush(RectangleF bounds, Color fallback)
        {
            Color start = Color.IsEmpty ? fallback : Color;
            Color end = EndColor.IsEmpty ? start : EndColor;
            if (start == end || bounds.Width <= 0 || bounds.Height <= 0)
                return new SolidBrush(start);
            return new System.Drawing.Drawing2D.LinearGradientBrush(bounds, start, end, System.Drawing.Drawing2D.LinearGradientMode.ForwardDiagonal);
        }
    }

    public class NLineProperties
    {
        public NLineProperties()
        {
            Width = 1;
            Color = Color.Black;
        }

        public NLineProperties(int width, Color color)
        {
            Width = width;
            Color = color;
        }

        public int Width { get; set; }

        public Color Color { get; set; }
    }

    public class NStandardFrame
    {
        private readonly NLineProperties _border = new NLineProperties();

        public NLineProperties Border
        {
            get { return _border; }
        }

        public FrameBevelStyle OuterStyle { get; set; }

        public FrameBevelStyle InnerStyle { get; set; }
    }

    public class NTextProperties
    {
        private readonly NFillEffect _fillEffect = new NFillEffect();

        /// <summary>Null for the control's font.</summary>
        public Font Font { get; set; }

        /// <summary>The text color.</summary>
        public NFillEffect FillEffect
        {
            get { return _fillEffect; }
        }
    }

    public class NShadow
    {
        public ShadowType Type { get; set; }
    }

    public class NBackplane
    {
        private readonly NShadow _shadow = new NShadow();
        private readonly NFillEffect _fillEffect = new NFillEffect(Color.White);

        public NShadow Shadow
        {
            get { return _shadow; }
        }

        public NFillEffect FillEffect
        {
            get { return _fillEffect; }
        }
    }
}
