using System.Diagnostics;
using System.Web;

namespace EvbeDex.Common.Utilities
{
	public static class DebuggingHelper
	{
		/// <summary>
		/// True when the web application is compiled for debugging (compilation debug="true") or a
		/// debugger is attached.
		/// </summary>
		public static bool IsDebugMode
		{
			get { return Debugger.IsAttached || (HttpContext.Current != null && HttpContext.Current.IsDebuggingEnabled); }
		}
	}
}
