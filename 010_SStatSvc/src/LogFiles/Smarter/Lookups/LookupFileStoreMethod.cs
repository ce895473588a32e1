namespace SStatSvc.LogFiles.Smarter.Lookups
{
    /// <summary>
    /// Storage method, whether a file will store things daily or monthly.
    /// </summary>
    public enum LookupFileStoreMethod
    {
        /// <summary>
        /// File stores logs on a daily basis.
        /// </summary>
        Daily,
        /// <summary>
        /// File stores logs on a monthly basis.
        /// </summary>
        Monthly
    }
}
