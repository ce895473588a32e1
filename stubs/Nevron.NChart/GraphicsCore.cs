// Stand-in for the Nevron.GraphicsCore types the callers in this tree use (outside Nevron chart
// assemblies): the settings that choose how a chart looks, and the SVG export settings.
using System.Collections;

namespace Nevron.GraphicsCore
{
    public enum RenderDevice
    {
        GDI,
        OpenGL
    }

    public enum FrameBevelStyle
    {
        None,
        Flat
    }

    public enum ShadowType
    {
        None
    }

    public enum LightScheme
    {
        BoldBright,
        SimpleThreePoint,
        Predefined08,
        NightHawk,
        Metallic
    }

    /// <summary>The view of a chart; the stand-in draws every one flat.</summary>
    public enum PredefinedProjection
    {
        Orthogonal,
        Perspective,
        PerspectiveRotated,
        PerspectiveTilted,
        PerspectiveHalfLeft,
        PerspectiveElevated,
        IsometricFrontRight
    }

    public enum ProjectionType
    {
        Orthogonal,
        Perspective
    }

    public enum MarginMode
    {
        Full,
        DimensionScalesAndAxes
    }

    public enum GradientStyle
    {
        DiagonalUp,
        DiagonalDown
    }

    public enum GradientVariant
    {
        Variant1
    }

    public enum PredefinedTextLayout
    {
        Horizontal
    }

    public enum VertAlign
    {
        Top,
        Center
    }

    public enum PointStyle
    {
        Sphere
    }

    public class NJPEGDescription
    {
    }

    public class NSVGRenderSettings
    {
        /// <summary>The chart goes into the SVG as an embedded image.</summary>
        public bool EmbedImagesInSVG { get; set; }

        public NJPEGDescription EmbeddedImageDescription { get; set; }

        public bool EnableInteractivity { get; set; }

        /// <summary>Written as attributes of the svg element.</summary>
        public Hashtable Attributes { get; set; }
    }
}
