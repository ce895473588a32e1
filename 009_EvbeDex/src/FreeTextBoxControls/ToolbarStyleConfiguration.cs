namespace FreeTextBoxControls
{
    /// <summary>
    /// Look of the toolbar
    /// </summary>
    public enum ToolbarStyleConfiguration
    {
        OfficeXP,
        Office2000,
        Office2003,
        /// <summary>
        /// NotSet comes last, so the zero default is OfficeXP, not NotSet.
        /// </summary>
        NotSet
    }
}
