using SStatSvc.Utility;

namespace SStatSvc.Config
{
	/// <summary>
	/// Set various states of the site, including what state it is in,
	/// disabling status, and so on.
	/// </summary>
    public enum StatusType
    {
	    /// <summary>
	    /// Site is in the queue but not yet done.
	    /// </summary>
	    InQueue = 0,

	    /// <summary>
	    /// Site is currently being moved.
	    /// </summary>
	    Moving = 1,

	    /// <summary>
	    /// Site is currenlty being analyzed and gathering log files.
	    /// </summary>
	    Analyzing = 2,

	    /// <summary>
	    /// Site is currently being reimported.
	    /// </summary>
	    ReImporting = 3,

	    /// <summary>
	    /// Site is currently being recalculated (first part of the re-process).
	    /// </summary>
	    ReProcessing = 4,

	    /// <summary>
	    /// Site is curretnly being recalculated (second part of the re-process).
	    /// </summary>
	    ReProcessingStep2 = 5,
  		    
	    /// <summary>
	    /// Task has been paused.
	    /// </summary>
	    Paused = 6,

	    /// <summary>
	    /// Task has been diabled.
	    /// </summary>
	    Disabled = 7
    }
}
