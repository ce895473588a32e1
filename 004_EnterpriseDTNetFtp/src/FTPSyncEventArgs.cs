using System;

namespace EnterpriseDT.Net.Ftp
{
	/// <summary> 
	///  Event handler to capture synchronization events. Each event 
	///  has the local file and remote file as arguments, as well as 
	///  information on whether the event can be cancelled, whether 
	///  it was cancelled, and the exception (if applicable).
	/// </summary>
	///	<example>
	/// <para></para>
	///  <code>
	///  // define the DownloadFileHandler method
	///  private void DownloadFileHandler(System.Object sender, 
	///          EnterpriseDT.Net.Ftp.FTPSyncEventArgs e)
	///  {
	///		if (e.Exception != null)
	///		{
	///			CapturedEvents.Text =  e.LocalDirectory.Name + 
	///			" - Exception: " + e.Exception.Message + "\r\n" + 
	///			CapturedEvents.Text;
	///		}
	///		else
	///		{
	///			CapturedEvents.Text = e.LocalDirectory.Name + 
	///			" - downloaded" + "\r\n" + CapturedEvents.Text;
	///		}
	///  }
	/// 		
	///  // assign the event to the DownloadFileHandler method
	///  sync.OnDownloadFileCompleted += new 
	///	EnterpriseDT.Net.Ftp.FTPSyncEvent(this.DownloadFileHandler);	
	///  </code>
	/// </example>	
	public class FTPSyncEventArgs : FTPCancelableEventArgs
	{
		
		/// <summary> The remote file </summary>
		protected FTPFile remote;
		/// <summary> The local file </summary>
		protected FTPFile local;
		/// <summary> The accumulated statistics </summary>
		protected FTPSyncResults theResults;

		/// <summary> Internal constructor for event that takes strings
		/// for the file names
		/// </summary>
		internal FTPSyncEventArgs(string local, string remote, bool canBeCancelled, 
			bool cancel, System.Exception ex, FTPSyncResults results) : 
			this(new FTPFile(local, 0L, true, DateTime.MinValue), new FTPFile(remote, 0L, true, DateTime.MinValue), canBeCancelled, cancel, ex)
		{
			// Only the string-name constructor sets the totals; events built from FTPFile objects
			// leave Results null, so handlers must check it before use.
			theResults = results;
		}

		/// <summary> Internal constructor for event.</summary>
		internal FTPSyncEventArgs(FTPFile local, FTPFile remote, bool canBeCancelled, 
			bool cancel, System.Exception ex) : base(canBeCancelled, cancel, ex)
		{
			// Both entries are stored as given with no null check, so either may be null when a
			// caller passes one.
			this.local = local;
			this.remote = remote;
		}
		
		/// <summary> Gets the local file.</summary>
		/// <returns> The local directory.
		/// </returns>
		public FTPFile LocalDirectory
		{
			get
			{
				// This is an FTPFile, not a path: when built from names, its size is zero, its
				// date is DateTime.MinValue and it is marked as a directory, whatever the entry
				// really is.
				return local;
			}
			
		}
		
		/// <summary> Gets the remote file.</summary>
		/// <returns> The remote directory.
		/// </returns>
		public FTPFile RemoteDirectory
		{
			get
			{
				return remote;
			}
		}

		
		/// <summary> Gets the accumulated FTPSyncResults.
		/// </summary>
		public FTPSyncResults Results
		{
			get
			{
				// The same results object passed in is returned, so totals read here can change as
				// the run goes on.
				return theResults;
			}
			
		}
		
	}
}
