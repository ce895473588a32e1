using System.Collections;
using System.Xml.Schema;
using System.Security;
using System.Security.Cryptography;
using System.Web.UI.WebControls;

namespace RalveLia.Config.Files {
	/// <summary>
	/// Holds the process-wide configuration in static fields; constructing an instance sets
	/// nothing.
	/// </summary>
	public class AppConfig {
		#region private fields
		
		protected static object Locker=new object();
		protected static ArrayList ServerList=new ArrayList();
		protected static ArrayList SiteList=new ArrayList();
		#endregion
		#region public properties
		/// <summary>
		/// Stays null until assigned elsewhere.
		/// </summary>
		public static ConfigSettings Settings=null;
		#endregion
		#region public functions
		public AppConfig() {
		}
		#endregion
	}
}
