namespace SStatSvc.Control
{
    /// <summary>
    /// Types of tasks that can be performed.
    /// </summary>
    public enum TaskTypes
    {
        /// <summary>
        /// Gathering logs from the site and then calculating statistics using them.
        /// </summary>
        Gather_And_Calculate = 0,
        /// <summary>
        /// Re-calculatin the statistics for an existing site.
        /// </summary>
        Recalculate_Statistics = 1,
        /// <summary>
        /// Moving an existing site.
        /// </summary>
        Move_Site = 2,
        /// <summary>
        /// Reimporting logs using local log files for an existing site.
        /// </summary>
        ReImport_Site = 3,
    }
}
