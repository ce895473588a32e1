namespace SSWeb.HelperClasses.ChartRendering
{
    using System;

    /// <summary>
    /// Type of Rendering<para></para>
    /// </summary>
    public enum RenderType
    {
        /// <summary>
        /// Jpeg<para></para>
        /// </summary>
        Jpeg = 0, 
        /// <summary>
        /// Gif<para></para>
        /// </summary>
        Gif = 1, 
        /// <summary>
        /// Png<para></para>
        /// </summary>
        Png = 2, 
        /// <summary>
        /// Svg<para></para>
        /// </summary>
        Svg = 3, 
    }
}
