namespace FreeTextBoxControls
{
    /// <summary>
    /// Reading order of the text
    /// </summary>
    public enum TextDirection
    {
        /// <summary>
        /// Left to right, normal direction
        /// </summary>
        LeftToRight,
        
        /// <summary>
        /// Right to left like Arabic characters
        /// </summary>
        RightToLeft
    }
}
