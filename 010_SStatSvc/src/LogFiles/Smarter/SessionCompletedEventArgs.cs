using System;

namespace SStatSvc.LogFiles.Smarter
{
	/// <summary>
	/// A session that has ended, handed to the stats collectors.
	/// </summary>
	public class SessionCompletedEventArgs : EventArgs
	{
		public SessionItemRecord theSession;

		public SessionCompletedEventArgs(SessionItemRecord sessionIn)
		{
			theSession = sessionIn;
		}
	}
}
