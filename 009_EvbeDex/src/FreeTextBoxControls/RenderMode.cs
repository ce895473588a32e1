namespace FreeTextBoxControls
{
    /// <summary>
    /// Mode that content is rendered in the Design mode.<br />
    /// Rich - Styled rendering
    /// Plain - Plain rendering
    /// NotSet - The default value is used
    /// </summary>
    public enum RenderMode
    {
        /// <summary>
        /// Values are explicit, so reordering members keeps stored or serialized numbers unchanged.
        /// </summary>
        Rich = 0,
        Plain = 1,
        NotSet = 2,
    }
}
