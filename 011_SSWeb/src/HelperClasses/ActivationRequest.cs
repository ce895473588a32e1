using System;
using System.Security.Cryptography;
using EvbeDex.Common;

namespace SSWeb.HelperClasses
{
    /// <summary>
    /// Contains data on an activation request.
    /// </summary>
    public class ActivationRequest
    {
        /// <summary>
        /// The license key to use for activation
        /// </summary>
        public string LicenseKey = "";

        /// <summary>
        /// The email address to use for activation
        /// </summary>
        public string Email = "";

        /// <summary>
        /// The password to use for authentication
        /// </summary>
        public string Password = "";

        /// <summary>
        /// Master (e.g. RalveLia) product name
        /// </summary>
        public string MasterProductName = "";

        /// <summary>
        /// Master (e.g. RalveLia) product version
        /// </summary>
        public string MasterProductVersion = "";

        /// <summary>
        /// The machine name that this request will be made from
        /// </summary>
        public string MachineName = "";

        /// <summary>
        /// The current SQL server being used
        /// </summary>
        public string SqlServer = "";

        /// <summary>
        /// The current number of servers that the installation is tracking
        /// </summary>
        public int CurrentServers = -1;

        /// <summary>
        /// The current number of sites that the installation has
        /// </summary>
        public int CurrentSites = -1;

        /// <summary>
        /// The current number of users that the installation has
        /// </summary>
        public int CurrentUsers = -1;

        /// <summary>
        /// Default no-argument constructor.
        /// </summary>
        public ActivationRequest()
        {
        }

        /// <summary>
        /// Verify all contents and clean informatino
        /// </summary>
        public void VerifyAndClean()
        {
            // Leading and trailing whitespace is removed before the request is sent. A null field
            // throws here, and the count fields are left unchanged.
            Email = Email.Trim();
            LicenseKey = LicenseKey.Trim();
            Password = Password.Trim();
            MasterProductName = MasterProductName.Trim();
            MasterProductVersion = MasterProductVersion.Trim();
            MachineName = MachineName.Trim();
            SqlServer = SqlServer.Trim();
        }
    }
}
