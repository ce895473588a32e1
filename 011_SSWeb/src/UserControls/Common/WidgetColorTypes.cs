/*
 * Declares a three-member enum of widget color names.
 */
namespace SSWeb.UserControls.Common
{
    public enum WidgetColorTypes
    {
        /// <summary>
        /// Blue has value zero, so an unassigned field of this type reads as Blue.
        /// </summary>
        Blue,
        Yellow,
        Gray
    }
}
