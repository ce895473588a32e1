/*
 * Makes sure the runtime's Temporary ASP.NET Files folder exists, then picks a run mode from the
 * arguments: a ShellForm window on the desktop, or the SSWebSvr service handed to ServiceBase.Run.
 */
namespace SeldeLin
{
    using System;
    using System.Runtime.InteropServices;
    using System.ServiceProcess;
    using System.Windows.Forms;
    using System.IO;

    static class Program
    {
        /// <summary>
        /// The main entry point for the application.
        /// </summary>
        static void Main(string[] args)
        {
            // Creating the folder is best effort: any exception is swallowed so that startup goes
            // on either way.
            try
            {
                string runtimeDir = RuntimeEnvironment.GetRuntimeDirectory();
                string aspTempFilesFolder = Path.Combine(runtimeDir, "Temporary ASP.NET Files");
                if (!Directory.Exists(aspTempFilesFolder))
                {
                    Directory.CreateDirectory(aspTempFilesFolder);
                }
            }
            catch(Exception)
            {

            }

            // Only the first argument is checked, and it is lowercased, so "/SHELL" also matches;
            // no arguments or any other value leads to service mode.
            if (args.Length > 0 && args[0].ToLower() == "/shell")
            {
                Application.Run(new ShellForm());
            }
            else
            {
                ServiceBase[] ServicesToRun;
                ServicesToRun = new ServiceBase[] 
            { 
                new SSWebSvr.SSWebSvr() 
            };
                ServiceBase.Run(ServicesToRun);
            }
        }
    }
}
