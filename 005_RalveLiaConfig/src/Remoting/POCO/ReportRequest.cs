using System;

namespace RalveLia.Config.Remoting.POCO {
	public enum ReportRequestProcessingState {
		Queued,
		Processing,
		Completed,
		Canceled,
		Exception
	}

	/// <summary>
	/// The progress of a report request on one server, or over all of them.
	/// </summary>
	[Serializable]
	public class ReportRequestStatus {
		public ReportRequestProcessingState processingState=ReportRequestProcessingState.Queued;
		public uint percentComplete;
		public Exception exception;
	}

	[Serializable]
	public class ReportRequestArgs {
	}
}
