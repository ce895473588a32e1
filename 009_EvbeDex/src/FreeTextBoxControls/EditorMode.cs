namespace FreeTextBoxControls
{
    /// <summary>
    /// Whether the editor opens in HTML mode or in Design mode
    /// </summary>
    public enum EditorMode
    {
        /// <summary>
        /// HtmlMode is the implicit zero value, so an unassigned EditorMode field means HTML mode.
        /// </summary>
        HtmlMode,
        DesignMode
    }
}
