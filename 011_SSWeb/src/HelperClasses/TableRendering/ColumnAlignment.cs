namespace SSWeb.HelperClasses.TableRendering
{
    /// <summary>
    /// How to align the columns on rendering
    /// </summary>
    public enum ColumnAlignment
    {
        /// <summary>
        /// Left is 0, so an unassigned alignment defaults to Left.
        /// </summary>
        Left,
        Right,
        Center
    }
}
