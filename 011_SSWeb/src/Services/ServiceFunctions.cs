using System;

namespace SSWeb.Services
{
    /// <summary>
    /// A class with functions that are used by the web services.
    /// </summary>
    public class ServiceFunctions
    {
        /// <summary>
        /// Authenticates the user accessing the webservice
        /// </summary>
        /// <param name="authString">The authentication string to validate - should be the username and password concatenated, seperated by a slash</param>
        /// <returns>True or False</returns>
        public static bool Authenticate(string authString)
        {
            RalveLia.Config.ConfigSettings settings = RalveLia.Config.AppConfigFile.Settings;
            string validAuthString = settings.RalveLiaAdmin + "/" + settings.RalveLiaPassword;
            return string.Compare(authString, validAuthString) == 0;
        }

        /// <summary>
        /// Authenticates the user accessing the webservices and throw an exception if the Authentication Failed
        /// </summary>
        /// <param name="authString">The authentication string to validate - should be the username and password concatenated, seperated by a slash</param>
        /// <exception cref="System.Exception">An exception with the message of "Not Authorized" is thrown if the credentials passed are not valid.</exception>
        public static void AuthenticateWithException(string authString)
        {
            if (!Authenticate(authString))
            {
                throw new System.Exception("Not Authorized");
            }
        }

        /// <summary>
        /// Authenticates the user accessing the webservice
        /// </summary>
        /// <param name="UserName">The authentication username to validate</param>
        /// <param name="Password">The authentication password to validate</param>
        /// <returns>True or False</returns>
        public static bool Authenticate(string UserName, string Password)
        {
            RalveLia.Config.ConfigSettings settings = RalveLia.Config.AppConfigFile.Settings;
            return UserName.EqualsInvariant(settings.RalveLiaAdmin) && (Password.Trim() == settings.RalveLiaPassword.Trim());
        }

        /// <summary>
        /// Authenticates the user accessing the webservices and throw an exception if the Authentication Failed
        /// </summary>
        /// <param name="UserName">The authentication username to validate</param>
        /// <param name="Password">The authentication password to validate</param>
        /// <exception cref="System.Exception">An exception with the message of "Not Authorized" is thrown if the credentials passed are not valid.</exception>
        public static void AuthenticateWithException(string UserName, string Password)
        {
            if (!Authenticate(UserName, Password))
            {
                throw new System.Exception("Not Authorized");
            }
        }
    }
}
