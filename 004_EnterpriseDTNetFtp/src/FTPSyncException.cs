using System;

namespace EnterpriseDT.Net.Ftp
{
	
	/// <summary> 
	/// Thrown when a directory synchronization error occurs. The 
	/// FTPSyncResults can be probed for statistics about the error.
	/// </summary>
	[Serializable]
	public class FTPSyncException:FTPException
	{
		
		/// <summary> 
		/// The FTPSyncResults object containing summary statistics.
		/// </summary>
		private FTPSyncResults theResults;
		
		/// <summary> 
		/// Constructs a new exception with the given message.
		/// </summary>
		/// <param name="message">The exception message.</param>
		/// <param name="results">The results so far.</param>
		internal FTPSyncException(string message, FTPSyncResults results) : 
			base(message)
		{
			// The results are stored as passed, so a null argument makes Results null and the
			// totals may keep changing after the throw.
			theResults = results;
		}
		
		
		/// <summary>
		/// Gets the results (the number of files transferred,
		/// files skipped, directories created, and bytes transferred)
		/// up to the point at which the failure occured.
		/// </summary>
		/// <returns> The results of upload at the point of failure.
		/// </returns>
		public FTPSyncResults Results
		{
			get
			{
				// The field is not serialized separately, so it carries whatever the runtime keeps
				// for this object.
				return theResults;
			}
		}
	}
}
