using System;
using System.Collections.Generic;

namespace RalveLia.Config.SiteTuning {
	public enum ErrorType {
		PageTitleMissing,
		MetaDescriptionTooLong,
		HighBrokenLinkFrequency,
		LowValueInternalLinkFrequency,
		OnlyAvailableOverHTTPS,
		PageRequiresAuthentication,
		ExternalResourceCSS,
		ExternalResourceJavaScript,
		ExternalResourceOther,
		UnminifiedCSS,
		UnminifiedJavaScript,
		HighNestedDivStructures,
		LargePageFileSize
	}

	public enum ErrorPriority {
		Low,
		Medium,
		High
	}

	/// <summary>
	/// One problem the site tuning scan found on a page; errorParams fill the placeholders of the
	/// error type's description.
	/// </summary>
	[Serializable]
	public class SiteTuningError {
		public int id;
		public string url="";
		public ErrorType errorType;
		public ErrorPriority errorPriority;
		public string[] errorParams=new string[0];
		public bool isDismissed;
	}

	/// <summary>
	/// The errors of a site's last scan with a count per priority of those not dismissed.
	/// </summary>
	[Serializable]
	public class SiteTuningErrors {
		public List<SiteTuningError> collections=new List<SiteTuningError>();

		public int High {
			get { return Count(ErrorPriority.High); }
		}

		public int Medium {
			get { return Count(ErrorPriority.Medium); }
		}

		public int Low {
			get { return Count(ErrorPriority.Low); }
		}

		protected int Count(ErrorPriority priority) {
			return collections.FindAll(delegate(SiteTuningError e) { return !e.isDismissed && e.errorPriority==priority; }).Count;
		}
	}

	public struct SiteTuningSettings {
		public int SiteId;
		public bool Enabled;
		public int ScanFrequency;
		public int MaxPages;
		public int MaxPagesPerMinute;
		public int MaxQueryPages;
	}

	public struct SiteTuningResult {
		public bool Result;
		public int ResultCode;
		public string Message;
		public SiteTuningSettings TuningSettings;
	}
}
