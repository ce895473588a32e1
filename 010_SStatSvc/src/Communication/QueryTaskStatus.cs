namespace SStatSvc.Communication
{
    /// <summary>
    /// An object passed from the Service to the Gui that describes the status of the 
    /// task the service is currently working on
    /// </summary>
    public class QueryTaskStatus
    {
        /// <summary>
        /// The percentage complete.
        /// </summary>
        public int PercentComplete = 0;
        /// <summary>
        /// What the task is currently doing
        /// </summary>
        public string CurrentAction = "";
    }
}
