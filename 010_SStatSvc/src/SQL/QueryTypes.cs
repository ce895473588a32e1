namespace SStatSvc.SQL
{
    /// <summary>
    /// SQL Query types
    /// </summary>
    public enum QueryTypes
    {
        /// <summary>
        /// unknown query
        /// </summary>
        UnknownQuery,
        /// <summary>
        /// select query
        /// </summary>
        SelectQuery,
        /// <summary>
        /// update query
        /// </summary>
        UpdateQuery,
        /// <summary>
        /// delete query
        /// </summary>
        DeleteQuery,
        /// <summary>
        /// insert query
        /// </summary>
        InsertQuery
    }
}
