using SStatSvc.Config;

namespace SStatSvc.LogFiles
{
	/// <summary>
	/// NCSA common and combined log format: read as the common format is (which takes a combined
	/// line's referrer and user agent too), written in the combined format.
	/// </summary>
	public class NCSALogFile : CLFLogFile
	{
		public NCSALogFile(SiteSettings detailsIn):base(detailsIn){
		}

		protected override string CombinedFields(LogFileEntry entry){
			return string.Format(" \"{0}\" \"{1}\"", entry.Referrer.Length>0?entry.Referrer:"-", entry.UserAgent.Length>0?entry.UserAgent:"-");
		}
	}
}
