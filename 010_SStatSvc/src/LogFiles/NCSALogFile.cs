using SStatSvc.Config;

namespace SStatSvc.LogFiles
{
	/// <summary>
	/// NCSA common (and combined) log format: the common-format reader and writer under the name the
	/// site settings and exports use.
	/// </summary>
	public class NCSALogFile : CLFLogFile
	{
		public NCSALogFile(SiteSettings detailsIn):base(detailsIn){
		}
	}
}
