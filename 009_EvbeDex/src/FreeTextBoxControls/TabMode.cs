namespace FreeTextBoxControls
{
    /// <summary>
    /// What to do when the user clicks on the tab key within the editor.<br />
    /// Disabled - Disable the tab key
    /// NextControl - Move to the next control on the page
    /// InsertSpaces - Insert spaces
    /// </summary>
    public enum TabMode
    {
        /// <summary>
        /// Disabled is the zero value, so an unset TabMode disables the tab key rather than moving
        /// focus.
        /// </summary>
        Disabled,
        NextControl,
        InsertSpaces
    }
}
