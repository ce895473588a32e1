using System;
using System.IO;
using System.Text;
using System.Globalization; 
using System.Web;

namespace EvbeDex.Web
{
	/// <summary>
	/// Used to provide consistent web paths across a site.
	/// </summary>
	public sealed class WebPath
    {
		public const string NOMACHINENAME = "NOMACHINENAMEAVAILABLE";

		private WebPath() {}

		static bool					created				= false;
		static string				physicalRootPath	= "";
		static string				physicalAppPath		= "";
		static object				vplocker			= new Object();
		static string				lastVirtualAppPath	= "";

		/// <summary>
		/// Reads each cached path once while a request is active. Later calls outside a request
		/// then rely on the cached values, such as lastVirtualAppPath. The root-path getters need
		/// HttpContext.Current.
		/// </summary>
		public static void EnsureAllCreated() {
			if (created) return;
			string	strTemp	= VirtualAppPath;
			strTemp			= PhysicalAppPath;
			strTemp			= PhysicalRootPath;
			strTemp			= HttpAbsoluteRootPath; 
			strTemp			= HttpAbsoluteRootPathNS; 
			strTemp			= HttpAbsoluteRootPathNoVirtualNS;
			created			= true;
		}

		/// <summary>
		/// Returns the machine name of the existing application
		/// </summary>
		public static string MachineName
		{ 	get
			{
				try
				{
					return System.Environment.MachineName;
				}
				catch
				{
					return NOMACHINENAME;
				}
			}
		}

		/// <summary>
		/// Combines a series of path strings in to a single valid URI path
		/// </summary>
		/// <param name="items">Path strings that should be combined</param>
		/// <returns>Combined path that can be used to navigate to a URI web resource</returns>
		public static string Combine(params string[] items)
		{
			StringBuilder sb = new StringBuilder();
			foreach (string stritem in items)
			{
				string	strTemp	= stritem;
				if (strTemp == null) strTemp = string.Empty;
				// Only one leading slash is stripped, so "//a" still joins as "/a".
				if (strTemp.StartsWith("/") || strTemp.StartsWith("\\"))
				{
					if (strTemp.Length > 1)
						strTemp = strTemp.Substring(1);
					else
						strTemp = string.Empty;
				}
				if (!string.IsNullOrEmpty(strTemp))
				{
					// A separator is added only when the previous item did not already end with
					// one.
					if (sb.Length > 0)
						if (sb[sb.Length - 1] != '/' && sb[sb.Length - 1] != '\\')
							sb.Append('/');
					sb.Append(strTemp);
				}
			}
			// A leading "~/" is replaced with the application root, e.g. ("~/", "img", "a.gif")
			// with root "/app/" gives "/app/img/a.gif".
			if (sb.Length > 2)
			{
				if (sb[0] == '~' && sb[1] == '/')
				{
					sb.Remove(0, 2);
					sb.Insert(0, WebPath.VirtualAppPath);
				}
			}
			return sb.ToString();
		}

		#region Root Paths
		/// <summary>
		/// Returns the physical root path of the existing application
		/// </summary>
		public static string PhysicalRootPath 
		{
			get {
				// Cached after the first call. This first call needs an active HttpContext,
				// otherwise it throws.
				if (physicalRootPath.Length == 0) {
					physicalRootPath	= HttpContext.Current.Server.MapPath("~/").Replace('/', Path.DirectorySeparatorChar);
					if (!physicalRootPath.EndsWith(Path.DirectorySeparatorChar.ToString()))
						physicalRootPath += Path.DirectorySeparatorChar;
				}
				return physicalRootPath; 
			}
		}

		/// <summary>
		/// Returns the physical root path of the existing application without ending backslash
		/// </summary>
		public static string PhysicalRootPathNS
		{
			get {
				string	strPath				= PhysicalRootPath;
				// A bare root "\" gives an empty string rather than a lone separator.
				if (strPath == Path.DirectorySeparatorChar.ToString())
					return "";
				return strPath.Substring(0, strPath.Length - 1);
			}
		}

        /// <summary>
		/// Returns the physical application path of the existing application
		/// </summary>
		public static string PhysicalAppPath 
		{
			get {
				if (physicalAppPath.Length == 0) {
					physicalAppPath		= AppDomain.CurrentDomain.BaseDirectory.Replace('/', Path.DirectorySeparatorChar);
					if (!physicalAppPath.EndsWith(Path.DirectorySeparatorChar.ToString()))
						physicalAppPath += Path.DirectorySeparatorChar; 
				}
				return physicalAppPath; 
			}
		}
		
		/// <summary>
		/// Returns the physical application path of the existing application without ending backslash
		/// </summary>
		public static string PhysicalAppPathNS
		{
			get {
				string	strPath				= PhysicalAppPath;
				if (strPath == Path.DirectorySeparatorChar.ToString())
					return "";
				return strPath.Substring(0, strPath.Length - 1);
			}
		}

        /// <summary>
        /// Returns the physical path to where spell checking documents are stored.
        /// </summary>
        public static string PhysicalSpellPath
        {
            get { return PhysicalAppPath + Path.Combine("RadControls", "Spell", "TDF") + Path.DirectorySeparatorChar; }
        }

		/// <summary>
		/// Returns the physical skin path to where images are pulled from
		/// </summary>
		public static string PhysicalSkinPath {
			get { return PhysicalAppPath + "App_Themes" + Path.DirectorySeparatorChar; }
		}

		/// <summary>
		/// Returns the physical archives message path where messages are located
		/// </summary>
		public static string PhysicalArchivesPath
		{
			get { return PhysicalAppPath + Path.Combine("App_Data", "Archives") + Path.DirectorySeparatorChar; }
		}

		/// <summary>
		/// Returns the physical archives message path where messages are located without ending backslash
		/// </summary>
		public static string PhysicalArchivesPathNS
		{
			get { return PhysicalAppPath + Path.Combine("App_Data", "Archives"); }
		}

		/// <summary>
		/// This method exists statically for backwards compatibility 
		/// only and should not be used.
		/// 
		/// Returns the physical archives path where messages are located
		/// </summary>
		public static string physicalArchivePath
		{
			get { return @"C:\Archive\"; }
		}

		/// <summary>
		/// This method exists statically for backwards compatibility 
		/// only and should not be used.
		/// 
		/// Returns the physical archive path where messages are located without ending backslash
		/// </summary>
		public static string physicalArchivePathNS
		{
			get { return PhysicalAppPath + Path.Combine("App_Data", "Archive"); }
		}

		/// <summary>
		/// Returns the physical attachments path where attachments are located
		/// </summary>
		public static string PhysicalAttachmentsPath
		{
			get { return PhysicalAppPath + Path.Combine("App_Data", "Attachments") + Path.DirectorySeparatorChar; }
		}

		/// <summary>
		/// Returns the physical attachments path where attachments are located without ending backslash
		/// </summary>
		public static string PhysicalAttachmentsPathNS
		{
			get { return PhysicalAppPath + Path.Combine("App_Data", "Attachments"); }
		}

		/// <summary>
		/// Returns the virtual atttachments path where attachments are located
		/// </summary>
		public static string VirtualAttachmentsPath
		{
			get { return VirtualAppPath + "App_Data/Attachments/"; }
		}

		/// <summary>
		/// Returns the virtual atttachments path where attachments are located without ending backslash
		/// </summary>
		public static string VirtualAttachmentsPathNS
		{
			get { return VirtualAppPath + "App_Data/Attachments"; }
		}

		/// <summary>
		/// Returns the virtual application path of the existing application with ending slash
		/// </summary>
		public static string VirtualAppPath {
			get {
				if (HttpContext.Current != null && HttpContext.Current.Request != null) {
					string	strVPath			= HttpContext.Current.Request.ApplicationPath;
					if (!strVPath.StartsWith("/"))
						strVPath				= "/" + strVPath;
					if (!strVPath.EndsWith("/"))
						strVPath				= strVPath + "/";
					// Remembers the last value seen in a request so that calls with no
					// HttpContext, for example from background threads, still get a path.
					lock (vplocker) {
						lastVirtualAppPath		= strVPath;
					}
					return strVPath; 
				} else {
					// Returns an empty string if no request has been seen yet.
					return lastVirtualAppPath; 
				}
			}
		}

		/// <summary>
		/// Returns the virtual application path of the existing application without ending slash
		/// </summary>
		public static string VirtualAppPathNS
		{
			get {
				string	strVPath				= VirtualAppPath;
				// "/" gives an empty string, so "/app/" gives "/app" and the site root gives "".
				if (strVPath == "/")
					return "";
				return strVPath.Substring(0, strVPath.Length - 1);
			}

		}

		/// <summary>
		/// This method exists statically for backwards compatibility 
		/// only and should not be used.
		/// 
		/// Returns the virtual image path where images are stored
		/// </summary>
		public static string ImagesPath(string theme) {
			return VirtualSkinPath + theme + "/Images/";
		}

		/// <summary>
		/// Returns the virtual skins image path where images are pulled from
		/// </summary>
		public static string VirtualSkinPath
		{
			get { return VirtualAppPath + "App_Themes/"; }
		}

		/// <summary>
		/// Name of the folder of the themes under the application root
		/// </summary>
		public static string ThemeFolderName => "App_Themes";

		/// <summary>
		/// Returns the HTTP absolute root path of the existing application with ending slash
		/// </summary>
		public static string HttpAbsoluteRootPath {
			get {
				string	strPort		= string.Empty;
				// Only port 80 is omitted, so HTTPS on 443 still gets ":443" in the URL.
				if (HttpContext.Current.Request.Url.Port != 80)
					strPort			= ":" + HttpContext.Current.Request.Url.Port.ToString(CultureInfo.InvariantCulture);
				if (HttpContext.Current.Request.IsSecureConnection)
					return "https://" + HttpContext.Current.Request.Url.Host + strPort + VirtualAppPath;
				else
					return "http://" + HttpContext.Current.Request.Url.Host + strPort + VirtualAppPath;
			}
		}


		/// <summary>
		/// Returns the HTTP absolute root path of the existing application without ending slash
		/// </summary>
		public static string HttpAbsoluteRootPathNS {
			get {
				string	strPort		= string.Empty;
				if (HttpContext.Current.Request.Url.Port != 80)
					strPort			= ":" + HttpContext.Current.Request.Url.Port.ToString(CultureInfo.InvariantCulture);
				if (HttpContext.Current.Request.IsSecureConnection)
					return "https://" + HttpContext.Current.Request.Url.Host + strPort + VirtualAppPathNS;
				else
					return "http://" + HttpContext.Current.Request.Url.Host + strPort + VirtualAppPathNS;
			}
		}

		/// <summary>
		/// Returns the HTTP absolute root path of the existing application without ending slash and without virtual directory
		/// </summary>
		public static string HttpAbsoluteRootPathNoVirtualNS {
			get {
				string	strPort		= string.Empty;
				if (HttpContext.Current.Request.Url.Port != 80)
					strPort			= ":" + HttpContext.Current.Request.Url.Port.ToString(CultureInfo.InvariantCulture);
				if (HttpContext.Current.Request.IsSecureConnection)
					return "https://" + HttpContext.Current.Request.Url.Host + strPort;
				else
					return "http://" + HttpContext.Current.Request.Url.Host + strPort;
			}
		}
		#endregion
	}
}
