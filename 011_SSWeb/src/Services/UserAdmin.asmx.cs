using System;
using System.Collections.Generic;
using System.Linq;
using System.Web;
using System.Web.Services;
using RalveLia.Config.ConfigFiles;

namespace SSWeb.Services
{
    /// <summary>
    /// This web service contains methods that add, edit, and delete authenticated users from RalveLia sites.
    /// </summary>
    [WebService(Namespace = "http://webservices.example/stats/UserAdmin.asmx", Description = "This web service contains methods that add, edit, and delete authenticated users from RalveLia sites.")]
    [WebServiceBinding(ConformsTo = WsiProfiles.BasicProfile1_1)]
    [System.ComponentModel.ToolboxItem(false)]
    public class UserAdmin : System.Web.Services.WebService
    {
        /// <summary>
        /// This structure contains the results of most calls, including the reason for failure.
        /// </summary>
        public struct GenericResult
        {
            /// <summary>
            /// Returns true if the function call was successful.
            /// </summary>
            [EvbeDex.Common.Attributes.WebServiceDescription("Returns true if the function call was successful.")]
            public bool Result;

            /// <summary>
            /// A result code, which differs by function.
            /// </summary>
            [EvbeDex.Common.Attributes.WebServiceDescription("A result code, which differs by function.")]
            public int ResultCode;

            /// <summary>
            /// A text message explaining the results of the operation, including the reason for any failures.
            /// </summary>
            [EvbeDex.Common.Attributes.WebServiceDescription("A text message explaining the results of the operation, including the reason for any failures.")]
            public string Message;
        }

        /// <summary>
        /// This structure contains the results of a login operation.
        /// </summary>
        public struct LoginResult
        {
            /// <summary>
            /// Returns true if the function call was successful.
            /// </summary>
            [EvbeDex.Common.Attributes.WebServiceDescription("Returns true if the function call was successful.")]
            public bool Result;

            /// <summary>
            /// A result code, which differs by function.
            /// </summary>
            [EvbeDex.Common.Attributes.WebServiceDescription("A result code, which differs by function.")]
            public int ResultCode;

            /// <summary>
            /// A text message explaining the results of the operation, including the reason for any failures.
            /// </summary>
            [EvbeDex.Common.Attributes.WebServiceDescription("A text message explaining the results of the operation, including the reason for any failures.")]
            public string Message;
        }

        /// <summary>
        /// This structure contains information about a single user.
        /// </summary>
        public struct UserInfo
        {
            /// <summary>
            /// The numerical ID of the site, as defined in RalveLia.
            /// </summary>
            [EvbeDex.Common.Attributes.WebServiceDescription("The numerical ID of the site, as defined in RalveLia.")]
            public int SiteID;

            /// <summary>
            /// The login username for the user.
            /// </summary>
            [EvbeDex.Common.Attributes.WebServiceDescription("The login username for the user.")]
            public string UserName;

            /// <summary>
            /// The login password for the user.
            /// </summary>
            [EvbeDex.Common.Attributes.WebServiceDescription("The login password for the user.")]
            public string Password;

            /// <summary>
            /// The first name of the user.
            /// </summary>
            [EvbeDex.Common.Attributes.WebServiceDescription("The first name of the user.")]
            public string FirstName;

            /// <summary>
            /// The last name of the user.
            /// </summary>
            [EvbeDex.Common.Attributes.WebServiceDescription("The last name of the user.")]
            public string LastName;

            /// <summary>
            /// True if the user is a site administrator.
            /// </summary>
            [EvbeDex.Common.Attributes.WebServiceDescription("True if the user is a site administrator.")]
            public bool IsAdmin;

            /// <summary>
            /// True if the user is the site owner for a site (primary administrator).
            /// </summary>
            [EvbeDex.Common.Attributes.WebServiceDescription("True if the user is the site owner for a site (primary administrator).")]
            public bool IsSiteOwner;
        }

        /// <summary>
        /// This structure contains information about a single user.
        /// </summary>
        public struct UserInfo2
        {
            /// <summary>
            /// The numerical ID of the site, as defined in RalveLia.
            /// </summary>
            [EvbeDex.Common.Attributes.WebServiceDescription("The numerical ID of the site, as defined in RalveLia.")]
            public int SiteID;

            /// <summary>
            /// The login username for the user.
            /// </summary>
            [EvbeDex.Common.Attributes.WebServiceDescription("The login username for the user.")]
            public string UserName;

            /// <summary>
            /// The login password for the user.
            /// </summary>
            [EvbeDex.Common.Attributes.WebServiceDescription("The login password for the user.")]
            public string Password;

            /// <summary>
            /// The first name of the user.
            /// </summary>
            [EvbeDex.Common.Attributes.WebServiceDescription("The first name of the user.")]
            public string FirstName;

            /// <summary>
            /// The last name of the user.
            /// </summary>
            [EvbeDex.Common.Attributes.WebServiceDescription("The last name of the user.")]
            public string LastName;

            /// <summary>
            /// The email address of the user.
            /// </summary>
            [EvbeDex.Common.Attributes.WebServiceDescription("The email address of the user.")]
            public string EmailAddress;

            /// <summary>
            /// True if the user is a site administrator.
            /// </summary>
            [EvbeDex.Common.Attributes.WebServiceDescription("True if the user is a site administrator.")]
            public bool IsAdmin;

            /// <summary>
            /// True if the user is the site owner for a site (primary administrator).
            /// </summary>
            [EvbeDex.Common.Attributes.WebServiceDescription("True if the user is the site owner for a site (primary administrator).")]
            public bool IsSiteOwner;

            /// <summary>
            /// Other properties of a user
            /// </summary>
            [EvbeDex.Common.Attributes.WebServiceDescription("Other properties of a user")]
            public string[] Properties;
        }

        /// <summary>
        /// This structure contains the results of a function call for a request for a single user's information, including the reason for failure.
        /// </summary>
        public struct UserInfoResult
        {
            /// <summary>
            /// Returns true if the function call was successful.
            /// </summary>
            [EvbeDex.Common.Attributes.WebServiceDescription("Returns true if the function call was successful.")]
            public bool Result;

            /// <summary>
            /// A result code, which differs by function.
            /// </summary>
            [EvbeDex.Common.Attributes.WebServiceDescription("A result code, which differs by function.")]
            public int ResultCode;

            /// <summary>
            /// A text message explaining the results of the operation, including the reason for any failures.
            /// </summary>
            [EvbeDex.Common.Attributes.WebServiceDescription("A text message explaining the results of the operation, including the reason for any failures.")]
            public string Message;

            /// <summary>
            /// A user detail record, as defined in the UserInfo class.
            /// </summary>
            [EvbeDex.Common.Attributes.WebServiceDescription("A user detail record, as defined in the UserInfo class.")]
            public UserInfo user;
        }

        /// <summary>
        /// This structure contains the results of a function call for a request for a single user's information, including the reason for failure.
        /// </summary>
        public struct UserInfoResult2
        {
            /// <summary>
            /// Returns true if the function call was successful.
            /// </summary>
            [EvbeDex.Common.Attributes.WebServiceDescription("Returns true if the function call was successful.")]
            public bool Result;

            /// <summary>
            /// A result code, which differs by function.
            /// </summary>
            [EvbeDex.Common.Attributes.WebServiceDescription("A result code, which differs by function.")]
            public int ResultCode;

            /// <summary>
            /// A text message explaining the results of the operation, including the reason for any failures.
            /// </summary>
            [EvbeDex.Common.Attributes.WebServiceDescription("A text message explaining the results of the operation, including the reason for any failures.")]
            public string Message;

            /// <summary>
            /// A user detail record, as defined in the UserInfo2 class.
            /// </summary>
            [EvbeDex.Common.Attributes.WebServiceDescription("A user detail record, as defined in the UserInfo2 class.")]
            public UserInfo2 User;
        }
        /// <summary>
        /// This structure contains the results of a function call for a request for user information, including the reason for failure.
        /// </summary>
        public struct UserInfoResultArray
        {
            /// <summary>
            /// A text message explaining the results of the operation, including the reason for any failures.
            /// </summary>
            [EvbeDex.Common.Attributes.WebServiceDescription("A text message explaining the results of the operation, including the reason for any failures.")]
            public string Message;

            /// <summary>
            /// Returns true if the function call was successful.
            /// </summary>
            [EvbeDex.Common.Attributes.WebServiceDescription("Returns true if the function call was successful.")]
            public bool Result;

            /// <summary>
            /// A result code, which differs by function.
            /// </summary>
            [EvbeDex.Common.Attributes.WebServiceDescription("A result code, which differs by function.")]
            public int ResultCode;

            /// <summary>
            /// A list of user details, as defined in the UserInfo class.
            /// </summary>
            [EvbeDex.Common.Attributes.WebServiceDescription("A list of user details, as defined in the UserInfo class.")]
            public UserInfo[] user;

        }

        /// <summary>
        /// This structure contains the results of a function call for a request for user information, including the reason for failure.
        /// </summary>
        public struct UserInfoResultArray2
        {
            /// <summary>
            /// A text message explaining the results of the operation, including the reason for any failures.
            /// </summary>
            [EvbeDex.Common.Attributes.WebServiceDescription("A text message explaining the results of the operation, including the reason for any failures.")]
            public string Message;

            /// <summary>
            /// Returns true if the function call was successful.
            /// </summary>
            [EvbeDex.Common.Attributes.WebServiceDescription("Returns true if the function call was successful.")]
            public bool Result;

            /// <summary>
            /// A result code, which differs by function.
            /// </summary>
            [EvbeDex.Common.Attributes.WebServiceDescription("A result code, which differs by function.")]
            public int ResultCode;

            /// <summary>
            /// A list of user details, as defined in the UserInfo class.
            /// </summary>
            [EvbeDex.Common.Attributes.WebServiceDescription("A list of user details, as defined in the UserInfo class.")]
            public UserInfo2[] Users;

        }

        /// <summary>
        /// Adds a site user or site administrator to a RalveLia site.
        /// </summary>
        /// <param name="authUserName"></param>
        /// <param name="authPassword"></param>
        /// <param name="SiteID">The numerical ID of the site to which the user should be added.</param>
        /// <param name="UserName">The username that will be used by the user to login to RalveLia.</param>
        /// <param name="Password">The password with which the user will authenticate.</param>
        /// <param name="FirstName">The first name of the new user.</param>
        /// <param name="LastName">The last name of the new user.</param>
        /// <param name="IsAdmin">If this variable is set to true, the user will be added as a site administrator.  If false, the user will be added as a standard site user.</param>
        [WebMethod]
        [Obsolete("This function is now obsolete and has been replaced with the function " + nameof(AddUser2) + ".")]
        public GenericResult AddUser(string authUserName, string authPassword, int SiteID, string UserName, string Password, string FirstName, string LastName, bool IsAdmin)
        {
            return AddUser2(authUserName, authPassword, SiteID, UserName, Password, FirstName, LastName, IsAdmin, new List<string>());
        }

        /// <summary>
        /// Updates the properties for a user of a RalveLia site.
        /// </summary>
        /// <param name="authUserName"></param>
        /// <param name="authPassword"></param>
        /// <param name="SiteID">The numerical ID of the site to which the user belongs.</param>
        /// <param name="UserName">The username for the user you wish to modify.</param>
        /// <param name="Password">The new password with which the user will authenticate.</param>
        /// <param name="FirstName">The new first name of the new user.</param>
        /// <param name="LastName">The new last name of the new user.</param>
        /// <param name="IsAdmin">If this variable is set to true, the user will be changed to be a site administrator.  If false, the user will changed to be a standard site user.</param>
        [WebMethod]
        [Obsolete("This function is now obsolete and has been replaced with the function " + nameof(UpdateUser) + ".")]
        public GenericResult UpdateUser(string authUserName, string authPassword, int SiteID, string UserName, string Password, string FirstName, string LastName, bool IsAdmin)
        {
            return UpdateUser2(authUserName, authPassword, SiteID, UserName, Password, FirstName, LastName, IsAdmin, new List<string>());
        }

        /// <summary>
        /// Adds a site user or site administrator to a RalveLia site.
        /// </summary>
        /// <param name="authUserName"></param>
        /// <param name="authPassword"></param>
        /// <param name="SiteID">The numerical ID of the site to which the user should be added.</param>
        /// <param name="UserName">The username that will be used by the user to login to RalveLia.</param>
        /// <param name="Password">The password with which the user will authenticate.</param>
        /// <param name="FirstName">The first name of the new user.</param>
        /// <param name="LastName">The last name of the new user.</param>
        /// <param name="IsAdmin">If this variable is set to true, the user will be added as a site administrator.  If false, the user will be added as a standard site user.</param>
        /// <param name="properties">A list of 'name=value' pairs of variables to set.  The available variable names are: <ul><li>EmailAddress: Used for password recovery</li></ul></param>
        [WebMethod(Description = "Adds a site user or site administrator to a RalveLia site.")]
        [EvbeDex.Common.Attributes.WebMethodInput("authUserName", "")]
        [EvbeDex.Common.Attributes.WebMethodInput("authPassword", "")]
        [EvbeDex.Common.Attributes.WebMethodInput("SiteID", @"The numerical ID of the site to which the user should be added.")]
        [EvbeDex.Common.Attributes.WebMethodInput("UserName", @"The username that will be used by the user to login to RalveLia.")]
        [EvbeDex.Common.Attributes.WebMethodInput("Password", @"The password with which the user will authenticate.")]
        [EvbeDex.Common.Attributes.WebMethodInput("FirstName", @"The first name of the new user.")]
        [EvbeDex.Common.Attributes.WebMethodInput("LastName", @"The last name of the new user.")]
        [EvbeDex.Common.Attributes.WebMethodInput("IsAdmin", @"If this variable is set to true, the user will be added as a site administrator.  If false, the user will be added as a standard site user.")]
        [EvbeDex.Common.Attributes.WebMethodInput("properties", @"A list of 'name=value' pairs of variables to set.  The available variable names are: <ul><li>EmailAddress: Used for password recovery</li></ul>")]
        public GenericResult AddUser2(string authUserName, string authPassword, int SiteID, string UserName, string Password, string FirstName, string LastName, bool IsAdmin, List<string> properties)
        {
            var user = new ConfigUser();
            GenericResult retVal = new GenericResult();
            string retError = "";

            try
            {
                ServiceFunctions.AuthenticateWithException(authUserName, authPassword);
            }
            catch (Exception ex)
            {
                retVal.Result = false;
                retVal.ResultCode = -403;
                retVal.Message = ex.Message;
                return retVal;
            }

            if (!validateLoginInfo("Add", UserName, Password, ref retError))
            {
                retVal.Message = retError;
                retVal.Result = false;
                retVal.ResultCode = -1;
                return retVal;
            }

            ConfigUser[] siteUsers = ConfigUser.GetAllForSite(SiteID);

            user.SiteID = SiteID;
            user.UserName = UserName;
            user.Password = Password.Trim();
            user.FirstName = FirstName;
            user.LastName = LastName;
            user.IsSiteOwner = false;
            user.SecurityLevel = (IsAdmin) ? "Admin" : "User";
            if (siteUsers.Any(tmpUser => tmpUser.UserName == user.UserName))
            {
                retVal.Message = "User already exists. Please choose another username.";
                retVal.Result = false;
                retVal.ResultCode = -1;
                return retVal;
            }

            try
            {
                if (properties != null)
                {
                    foreach (string prop in properties)
                    {
                        string[] strSplit = (prop ?? "").Split(new []{'='}, 2);
                        if (strSplit.Length == 2)
                        {
                            string propName = strSplit[0].Trim().ToLowerInvariant();
                            if (propName == "emailaddress")
                                user.EmailForPasswordRecovery = strSplit[1].Trim();
                        }
                    }
                }

                user.Save();
            }
            catch (Exception ex)
            {
                retVal.Message = "Error occurred while saving user. " + ex.Message;
                retVal.Result = false;
                retVal.ResultCode = -2;
                return retVal;
            }

            retVal.Message = "User: " + user.UserName + " Added.";
            retVal.Result = true;
            retVal.ResultCode = 1;
            return retVal;
        }


        /// <summary>
        /// Updates the properties for a user of a RalveLia site.
        /// </summary>
        /// <param name="authUserName"></param>
        /// <param name="authPassword"></param>
        /// <param name="SiteID">The numerical ID of the site to which the user belongs.</param>
        /// <param name="UserName">The username for the user you wish to modify.</param>
        /// <param name="Password">The new password with which the user will authenticate.</param>
        /// <param name="FirstName">The new first name of the new user.</param>
        /// <param name="LastName">The new last name of the new user.</param>
        /// <param name="IsAdmin">If this variable is set to true, the user will be changed to be a site administrator.  If false, the user will changed to be a standard site user.</param>
        /// <param name="properties">A list of 'name=value' pairs of variables to set.  The available variable names are: <ul><li>EmailAddress: Used for password recovery</li></ul></param>
        [WebMethod(Description = "Updates the properties for a user of a RalveLia site.")]
        [EvbeDex.Common.Attributes.WebMethodInput("authUserName", "")]
        [EvbeDex.Common.Attributes.WebMethodInput("authPassword", "")]
        [EvbeDex.Common.Attributes.WebMethodInput("SiteID", @"The numerical ID of the site to which the user belongs.")]
        [EvbeDex.Common.Attributes.WebMethodInput("UserName", @"The username for the user you wish to modify.")]
        [EvbeDex.Common.Attributes.WebMethodInput("Password", @"The new password with which the user will authenticate.")]
        [EvbeDex.Common.Attributes.WebMethodInput("FirstName", @"The new first name of the new user.")]
        [EvbeDex.Common.Attributes.WebMethodInput("LastName", @"The new last name of the new user.")]
        [EvbeDex.Common.Attributes.WebMethodInput("IsAdmin", @"If this variable is set to true, the user will be changed to be a site administrator.  If false, the user will changed to be a standard site user.")]
        [EvbeDex.Common.Attributes.WebMethodInput("properties", @"A list of 'name=value' pairs of variables to set.  The available variable names are: <ul><li>EmailAddress: Used for password recovery</li></ul>")]
        public GenericResult UpdateUser2(string authUserName, string authPassword, int SiteID, string UserName, string Password, string FirstName, string LastName, bool IsAdmin, List<string> properties)
        {
            GenericResult retVal = new GenericResult();

            try
            {
                ServiceFunctions.AuthenticateWithException(authUserName, authPassword);
            }
            catch (Exception ex)
            {
                retVal.Result = false;
                retVal.ResultCode = -403;
                retVal.Message = ex.Message;
                return retVal;
            }

            ConfigUser user = ConfigUser.GetOne(SiteID, UserName, false);
            if (user == null)
            {
                retVal.Message = "Could not load user at this time.";
                retVal.Result = false;
                retVal.ResultCode = -1;
                return retVal;
            }

            user.Password = Password.Trim();
            user.FirstName = FirstName;
            user.LastName = LastName;
            user.SecurityLevel = (IsAdmin) ? "Admin" : "User";

            try
            {
                if (properties != null)
                {
                    foreach (string prop in properties)
                    {
                        string[] strSplit = (prop ?? "").Split(new[] { '=' }, 2);
                        if (strSplit.Length == 2)
                        {
                            string propName = strSplit[0].Trim().ToLowerInvariant();
                            if (propName == "emailaddress")
                                user.EmailForPasswordRecovery = strSplit[1].Trim();
                        }
                    }
                }

                user.Save();
            }
            catch (Exception ex)
            {
                retVal.Message = "An error occurred while trying to save user information. " + ex.Message;
                retVal.Result = false;
                retVal.ResultCode = -1;
                return retVal;
            }

            retVal.Message = "User saved.";
            retVal.Result = true;
            retVal.ResultCode = 1;
            return retVal;
        }

        /// <summary>
        /// Deletes a user from a site.  The user to be deleted must not be the site owner.  If you wish to delete a site owner, you must first use the SiteSiteOwner function to assign a different user.
        /// </summary>
        /// <param name="authUserName"></param>
        /// <param name="authPassword"></param>
        /// <param name="SiteID">The numerical ID of the site to which the user belongs.</param>
        /// <param name="UserName">The username for the user you wish to delete.</param>
        [WebMethod(Description = "Deletes a user from a site.  The user to be deleted must not be the site owner.  If you wish to delete a site owner, you must first use the SiteSiteOwner function to assign a different user.")]
        [EvbeDex.Common.Attributes.WebMethodInput("authUserName", "")]
        [EvbeDex.Common.Attributes.WebMethodInput("authPassword", "")]
        [EvbeDex.Common.Attributes.WebMethodInput("SiteID", @"The numerical ID of the site to which the user belongs.")]
        [EvbeDex.Common.Attributes.WebMethodInput("UserName", @"The username for the user you wish to delete.")]
        public GenericResult DeleteUser(string authUserName, string authPassword, int SiteID, string UserName)
        {
            GenericResult retVal = new GenericResult();

            try
            {
                ServiceFunctions.AuthenticateWithException(authUserName, authPassword);
            }
            catch (Exception ex)
            {
                retVal.Result = false;
                retVal.ResultCode = -403;
                retVal.Message = ex.Message;
                return retVal;
            }

            ConfigUser[] siteUsers = ConfigUser.GetAllForSite(SiteID);
            ConfigUser user = ConfigUser.GetOne(SiteID, UserName, false);
            if (user == null)
            {
                retVal.Message = "An error occurred while getting user information.";
                retVal.Result = false;
                retVal.ResultCode = -1;
                return retVal;
            }

            if (siteUsers.Length > 1)
            {
                if (user.IsSiteOwner)
                {
                    retVal.Message = "You cannot delete the site owner. You must first make another user site owner.";
                    retVal.Result = false;
                    retVal.ResultCode = -1;
                    return retVal;
                }

                ConfigUser.Delete(SiteID, UserName);
                retVal.Message = "";
                retVal.Result = true;
                retVal.ResultCode = 1;
            }
            else
            {
                retVal.Message = "You must have at least one user. To Delete this user, you must first create another user && make them the site owner.";
                retVal.Result = false;
                retVal.ResultCode = -1;
            }
            return retVal;
        }

        /// <summary>
        /// Returns information about a specific user for a site.
        /// </summary>
        /// <param name="authUserName"></param>
        /// <param name="authPassword"></param>
        /// <param name="SiteID">The numerical ID of the site to which the user belongs.</param>
        /// <param name="UserName">The username for the user you wish to inspect.</param>
        /// <returns>A UserInfoResult structure, which contains details about the request, and a UserInfo structure containing user information.</returns>
        [WebMethod(Description = "Returns information about a specific user for a site.")]
        [EvbeDex.Common.Attributes.WebMethodInput("authUserName", "")]
        [EvbeDex.Common.Attributes.WebMethodInput("authPassword", "")]
        [EvbeDex.Common.Attributes.WebMethodInput("SiteID", @"The numerical ID of the site to which the user belongs.")]
        [EvbeDex.Common.Attributes.WebMethodInput("UserName", @"The username for the user you wish to inspect.")]
        public UserInfoResult GetUser(string authUserName, string authPassword, int SiteID, string UserName)
        {
            UserInfoResult retVal = new UserInfoResult();
            UserInfo user = new UserInfo();

            try
            {
                ServiceFunctions.AuthenticateWithException(authUserName, authPassword);
            }
            catch (Exception ex)
            {
                retVal.Result = false;
                retVal.ResultCode = -403;
                retVal.Message = ex.Message;
                return retVal;
            }

            var configUser = ConfigUser.GetOne(SiteID, UserName, false);
            if (configUser == null)
            {
                retVal.Result = false;
                retVal.Message = "An error occurred while getting the user information.";
                retVal.ResultCode = -1;
                return retVal;
            }

            user.FirstName = configUser.FirstName;
            user.LastName = configUser.LastName;
            user.Password = configUser.Password.Trim();
            user.UserName = UserName;
            user.IsSiteOwner = configUser.IsSiteOwner;
            user.IsAdmin = configUser.SecurityLevel == "Admin";
            user.SiteID = SiteID;
            retVal.Message = "";
            retVal.Result = true;
            retVal.ResultCode = 1;
            retVal.user = user;

            return retVal;
        }

        /// <summary>
        /// Returns information about a specific user for a site.
        /// </summary>
        /// <param name="authUserName"></param>
        /// <param name="authPassword"></param>
        /// <param name="SiteID">The numerical ID of the site to which the user belongs.</param>
        /// <param name="UserName">The username for the user you wish to inspect.</param>
        /// <returns>A UserInfoResult2 structure, which contains details about the request, and a UserInfo2 structure containing user information.</returns>
        [WebMethod(Description = "Returns information about a specific user for a site.")]
        [EvbeDex.Common.Attributes.WebMethodInput("authUserName", "")]
        [EvbeDex.Common.Attributes.WebMethodInput("authPassword", "")]
        [EvbeDex.Common.Attributes.WebMethodInput("SiteID", @"The numerical ID of the site to which the user belongs.")]
        [EvbeDex.Common.Attributes.WebMethodInput("UserName", @"The username for the user you wish to inspect.")]
        public UserInfoResult2 GetUser2(string authUserName, string authPassword, int SiteID, string UserName)
        {
            UserInfoResult2 retVal = new UserInfoResult2();
            UserInfo2 user = new UserInfo2();

            try
            {
                ServiceFunctions.AuthenticateWithException(authUserName, authPassword);
            }
            catch (Exception ex)
            {
                retVal.Result = false;
                retVal.ResultCode = -403;
                retVal.Message = ex.Message;
                return retVal;
            }

            var configUser = ConfigUser.GetOne(SiteID, UserName, false);
            if (configUser == null)
            {
                retVal.Result = false;
                retVal.Message = "An error occurred while getting the user information.";
                retVal.ResultCode = -1;
                return retVal;
            }

            user.FirstName = configUser.FirstName;
            user.LastName = configUser.LastName;
            user.Password = configUser.Password.Trim();
            user.UserName = UserName;
            user.EmailAddress = configUser.EmailForPasswordRecovery ?? "";
            user.IsSiteOwner = configUser.IsSiteOwner;
            user.IsAdmin = configUser.SecurityLevel == "Admin";
            user.SiteID = SiteID;
            user.Properties = new string[]{};
            retVal.Message = "";
            retVal.Result = true;
            retVal.ResultCode = 1;
            retVal.User = user;

            return retVal;
        }

        /// <summary>
        /// Returns a list of all users for a site.
        /// </summary>
        /// <param name="authUserName"></param>
        /// <param name="authPassword"></param>
        /// <param name="SiteID">The numerical ID of the site.</param>
        [WebMethod(Description = "Returns a list of all users for a site.")]
        [EvbeDex.Common.Attributes.WebMethodInput("authUserName", "")]
        [EvbeDex.Common.Attributes.WebMethodInput("authPassword", "")]
        [EvbeDex.Common.Attributes.WebMethodInput("SiteID", @"The numerical ID of the site.")]
        public UserInfoResultArray GetUsers(string authUserName, string authPassword, int SiteID)
        {
            UserInfoResultArray retVal = new UserInfoResultArray();
            List<UserInfo> userList = new List<UserInfo>();

            try
            {
                ServiceFunctions.AuthenticateWithException(authUserName, authPassword);
            }
            catch (Exception ex)
            {
                retVal.Result = false;
                retVal.ResultCode = -403;
                retVal.Message = ex.Message;
                return retVal;
            }

            try
            {

                var siteUsers = ConfigUser.GetAllForSite(SiteID);
                foreach (var configUser in siteUsers)
                {
                    var user = new UserInfo
                               {
                                   FirstName = configUser.FirstName,
                                   LastName = configUser.LastName,
                                   Password = configUser.Password.Trim(),
                                   UserName = configUser.UserName,
                                   IsSiteOwner = configUser.IsSiteOwner,
                                   IsAdmin = configUser.SecurityLevel == "Admin",
                                   SiteID = SiteID
                               };
                    userList.Add(user);
                }
                retVal.Result = true;
                retVal.ResultCode = 1;
                retVal.Message = string.Empty;
                retVal.user = userList.ToArray();
                return retVal;
            }
            catch (Exception ex)
            {
                retVal.Result = false;
                retVal.ResultCode = -1;
                retVal.Message = "An error occurred while getting the users. " + ex.Message;
                return retVal;
            }
        }

        /// <summary>
        /// Returns a list of all users for a site.
        /// </summary>
        /// <param name="authUserName"></param>
        /// <param name="authPassword"></param>
        /// <param name="SiteID">The numerical ID of the site.</param>
        [WebMethod(Description = "Returns a list of all users for a site.")]
        [EvbeDex.Common.Attributes.WebMethodInput("authUserName", "")]
        [EvbeDex.Common.Attributes.WebMethodInput("authPassword", "")]
        [EvbeDex.Common.Attributes.WebMethodInput("SiteID", @"The numerical ID of the site.")]
        public UserInfoResultArray2 GetUsers2(string authUserName, string authPassword, int SiteID)
        {
            UserInfoResultArray2 retVal = new UserInfoResultArray2();
            List<UserInfo2> userList = new List<UserInfo2>();

            try
            {
                ServiceFunctions.AuthenticateWithException(authUserName, authPassword);
            }
            catch (Exception ex)
            {
                retVal.Result = false;
                retVal.ResultCode = -403;
                retVal.Message = ex.Message;
                return retVal;
            }

            try
            {

                var siteUsers = ConfigUser.GetAllForSite(SiteID);
                foreach (var configUser in siteUsers)
                {
                    var user = new UserInfo2
                    {
                        FirstName = configUser.FirstName,
                        LastName = configUser.LastName,
                        Password = configUser.Password.Trim(),
                        UserName = configUser.UserName,
                        EmailAddress = configUser.EmailForPasswordRecovery ?? "",
                        IsSiteOwner = configUser.IsSiteOwner,
                        IsAdmin = configUser.SecurityLevel == "Admin",
                        SiteID = SiteID,
                        Properties = new string[]{}
                    };
                    userList.Add(user);
                }
                retVal.Result = true;
                retVal.ResultCode = 1;
                retVal.Message = string.Empty;
                retVal.Users = userList.ToArray();
                return retVal;
            }
            catch (Exception ex)
            {
                retVal.Result = false;
                retVal.ResultCode = -1;
                retVal.Message = "An error occurred while getting the users. " + ex.Message;
                return retVal;
            }
        }

        /// <summary>
        /// Sets a user to be the site owner for a site.  Every site must have one and only one site owner, and the site owner cannot be deleted without another user taking its place.
        /// </summary>
        /// <param name="authUserName"></param>
        /// <param name="authPassword"></param>
        /// <param name="SiteID">The numerical ID of the site.</param>
        /// <param name="UserName">The username for the user that should become the new site owner.</param>
        [WebMethod(Description = "Sets a user to be the site owner for a site.  Every site must have one and only one site owner, and the site owner cannot be deleted without another user taking its place.")]
        [EvbeDex.Common.Attributes.WebMethodInput("authUserName", "")]
        [EvbeDex.Common.Attributes.WebMethodInput("authPassword", "")]
        [EvbeDex.Common.Attributes.WebMethodInput("SiteID", @"The numerical ID of the site.")]
        [EvbeDex.Common.Attributes.WebMethodInput("UserName", @"The username for the user that should become the new site owner.")]
        public GenericResult SetSiteOwner(string authUserName, string authPassword, int SiteID, string UserName)
        {
            GenericResult retVal = new GenericResult();

            try
            {
                ServiceFunctions.AuthenticateWithException(authUserName, authPassword);
            }
            catch (Exception ex)
            {
                retVal.Result = false;
                retVal.ResultCode = -403;
                retVal.Message = ex.Message;
                return retVal;
            }

            ConfigUser user = ConfigUser.GetOne(SiteID, UserName, false);
            ConfigUser siteOwner = ConfigUser.GetSiteOwner(SiteID);
            if (user == null)
            {
                retVal.Message = "An error occurred while getting the user.";
                retVal.Result = false;
                retVal.ResultCode = -1;
                return retVal;
            }

            if (siteOwner == null)
            {
                retVal.Message = "An error occurred while getting the current site owner.";
                retVal.Result = false;
                retVal.ResultCode = -1;
                return retVal;
            }

            try
            {
                user.IsSiteOwner = true;
                user.SecurityLevel = "Admin";
                siteOwner.IsSiteOwner = false;
                siteOwner.Save();
                user.Save();
            }
            catch (Exception ex)
            {
                retVal.Message = "An error occurred while saving the user. " + ex.Message;
                retVal.Result = false;
                retVal.ResultCode = -1;
                return retVal;
            }
            retVal.Message = "";
            retVal.Result = true;
            retVal.ResultCode = 1;
            return retVal;
        }

        /// <summary>
        /// Validates the login credentials for a specific site user.
        /// </summary>
        /// <param name="authUserName"></param>
        /// <param name="authPassword"></param>
        /// <param name="SiteID">The numerical ID of the site.</param>
        /// <param name="UserName">The username for the user for which you want to attempt a login.</param>
        /// <param name="Password">The password entered by the user.</param>
        [WebMethod(Description = "Validates the login credentials for a specific site user.")]
        [EvbeDex.Common.Attributes.WebMethodInput("authUserName", "")]
        [EvbeDex.Common.Attributes.WebMethodInput("authPassword", "")]
        [EvbeDex.Common.Attributes.WebMethodInput("SiteID", @"The numerical ID of the site.")]
        [EvbeDex.Common.Attributes.WebMethodInput("UserName", @"The username for the user for which you want to attempt a login.")]
        [EvbeDex.Common.Attributes.WebMethodInput("Password", @"The password entered by the user.")]
        public LoginResult ValidateLogin(string authUserName, string authPassword, int SiteID, string UserName, string Password)
        {
            LoginResult retVal = new LoginResult();

            try
            {
                ServiceFunctions.AuthenticateWithException(authUserName, authPassword);
            }
            catch (Exception ex)
            {
                retVal.Result = false;
                retVal.ResultCode = -403;
                retVal.Message = ex.Message;
                return retVal;
            }

            var user = ConfigUser.GetOne(SiteID, UserName, false);

            if (user == null)
            {
                retVal.Message = "User does not exist.";
                retVal.Result = false;
                retVal.ResultCode = -1;
                return retVal;
            }

            if (user.Password.Trim() != Password.Trim())
            {
                retVal.Result = false;
                retVal.Message = "Passwords do not match.";
                retVal.ResultCode = -1;
                return retVal;
            }

            retVal.Result = true;
            retVal.Message = string.Empty;
            retVal.ResultCode = 1;
            return retVal;
        }

        /// <summary>
        /// Validates provided login info.
        /// </summary>
        /// <param name="sAction"></param>
        /// <param name="username"></param>
        /// <param name="pass"></param>
        /// <param name="retError"></param>
        /// <returns>Returns true if login info passes validation</returns>
        private bool validateLoginInfo(string sAction, string username, string pass, ref string retError)
        {
            if (sAction == "Add")
            {
                if (username == "")
                {
                    retError = "No user name entered. Please enter a Valid user name.";
                    return false;
                }
                else if (pass == "")
                {
                    retError = "No Password entered. Please enter a valid password";
                    return false;
                }
                else
                {
                    return true;
                }
            }
            else
            {
                return false;
            }

        }

    }


}
