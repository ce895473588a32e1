/*
 * Registers the program as a Windows service: the constructor builds a process installer that runs
 * under LocalSystem and a service installer that starts automatically, and adds both to
 * Installers. After install, a handler writes the description into the service's registry key and
 * creates a Parameters subkey. Before uninstall, another handler deletes that subkey. Both
 * handlers swallow every exception, so a registry error never stops an install or uninstall.
 */
using System;
using System.ComponentModel;
using System.Configuration.Install;
using Microsoft.Win32;
using System.ServiceProcess;

namespace SStatSvc
{
    /// <summary>
    /// Installs the service.
    /// </summary>
    [RunInstaller(true)]
    public class ProjectInstaller : System.Configuration.Install.Installer
    {
        /// <summary>
        /// This one string is used both as the display name and as the registry Description value.
        /// </summary>
        const string ServiceDescription = "RalveLia(TM) Service"; //Service description
        private System.ServiceProcess.ServiceProcessInstaller serviceProcessInstaller1;
        private System.ServiceProcess.ServiceInstaller serviceInstaller1;
        /// <summary>
        /// Required designer variable.
        /// </summary>
        private Container components;

        /// <summary>
        /// Construct the installer for services
        /// </summary>
        public ProjectInstaller()
        {
            //Initialize the components once
            InitializeComponent();
        }
        
        #region Component Designer Code

        /// <summary>
        /// Required method for Designer support - do not modify
        /// the contents of this method with the code editor.
        /// </summary>
        private void InitializeComponent()
        {
            this.serviceProcessInstaller1 = new System.ServiceProcess.ServiceProcessInstaller();
            this.serviceInstaller1 = new System.ServiceProcess.ServiceInstaller();

            this.serviceProcessInstaller1.Account = System.ServiceProcess.ServiceAccount.LocalSystem; 
            this.serviceProcessInstaller1.Password = null; 
            this.serviceProcessInstaller1.Username = null;

            this.serviceInstaller1.DisplayName = ProjectInstaller.ServiceDescription; 
            this.serviceInstaller1.ServiceName = "SSCollect"; 
            this.serviceInstaller1.StartType = System.ServiceProcess.ServiceStartMode.Automatic;
            this.serviceInstaller1.BeforeUninstall += new System.Configuration.Install.InstallEventHandler(serviceInstaller1_BeforeUninstall);
            this.serviceInstaller1.AfterInstall += new System.Configuration.Install.InstallEventHandler(serviceInstaller1_AfterInstall);

            this.Installers.AddRange(new System.Configuration.Install.Installer[] {this.serviceProcessInstaller1, this.serviceInstaller1});
        }

        private void serviceInstaller1_AfterInstall(object sender, InstallEventArgs e)
        {
            try
            {
                RegistryKey oKey;
                // Opened writable so values and subkeys can be changed; if the key is missing,
                // OpenSubKey returns null and the next line throws into the empty catch.
                oKey = Registry.LocalMachine.OpenSubKey("System\\CurrentControlSet\\Services\\" + serviceInstaller1.ServiceName, true);
                oKey.SetValue("Description", ProjectInstaller.ServiceDescription);
                oKey.CreateSubKey("Parameters");
                oKey.Close();
            }
            catch (Exception )
            {
            }
        }

        private void serviceInstaller1_BeforeUninstall(object sender, InstallEventArgs e)
        {
            try
            {
                RegistryKey oKey;
                oKey = Registry.LocalMachine.OpenSubKey("System\\CurrentControlSet\\Services\\" + serviceInstaller1.ServiceName, true);
                // If Parameters does not exist, DeleteSubKey throws and the empty catch absorbs
                // it.
                oKey.DeleteSubKey("Parameters");
                oKey.Close();
            }
            catch (Exception )
            {
            }
        }
        #endregion
    }
}
