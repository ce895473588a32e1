using System;
using System.IO;
using System.Web.Configuration;
using System.Reflection;
using System.Xml.Serialization;

using System.ServiceProcess;
using System.Configuration.Install;


namespace SStatSvc.Utility
{
	/// <summary>
	/// This class contains the constants used throughout.
	/// </summary>
	public class Constants
	{
        // This is the directory that the service is running in
        private static string _AssemblyDirectory = Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly().Location);
        private static string _AssemblyFile = Assembly.GetExecutingAssembly().Location;
        private const string NOMACHINENAME = "Not Available";

        public static string GetAuthString()
        {
            return "username/password";
        }

        public static string AssemblyDirectory
        {
            get { return _AssemblyDirectory; }
        }
        public static string AssemblyFile
        {
            get { return _AssemblyFile; }
        }
        public static Version AssemblyVersion
        {
            get { return System.Reflection.Assembly.GetExecutingAssembly().GetName().Version; }
        }
        /// <summary>
        /// Since this is a service, there may not be a user logged in.  In this case
        /// we need to have a cached value.  Use this when you want to get the machine
        /// of a service object.
        /// </summary>
        public static string MachineName
        {
            // Falls back to "Not Available" if the machine name cannot be read.
            get
            {
                try { return System.Environment.MachineName; }
                catch { return NOMACHINENAME; }
            }
        }
        
	}
}
