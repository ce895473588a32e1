namespace FreeTextBoxControls
{
    /// <summary>
    /// Where the javascript lies, inside the page or is an external file?
    /// </summary>
    public enum ScriptMode
    {
        /// <summary>
        /// InPage is the zero value and therefore the default for unassigned fields.
        /// </summary>
        InPage,
        External
    }
}
