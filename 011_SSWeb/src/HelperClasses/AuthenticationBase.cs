using System;

namespace SSWeb.HelperClasses
{
	/// <summary>
	/// Base authentication class, to be overridden by custom authessntication handlers.
	/// </summary>
	public class AuthenticationBase
	{
		/// <summary>
		/// Initializes new AuthenticationBase class.
		/// </summary>
		protected AuthenticationBase()
		{
            // A fresh account starts at the lowest level with no flags and empty credentials, so
            // later reads never meet null strings.
            SecurityLevel = AuthenticationSecurityLevel.User;
            Flags = new bool[0];
			Password = string.Empty;
			Username = string.Empty;
		}

		/// <summary>
		/// Returns if the user is authenticated or not.
		/// </summary>
		public bool Authenticated { get; set; }

		/// <summary>
		/// Returns the logged in username.
		/// </summary>
		public string Username { get; set; }

		/// <summary>
		/// Returns the logged in password.
		/// </summary>
		public string Password { get; set; }

		/// <summary>
		/// Flags array.
		/// </summary>
		protected bool[] Flags { get; set; }

		/// <summary>
		/// Security level.
		/// </summary>
		public AuthenticationSecurityLevel SecurityLevel { get; set; }

		/// <summary>
		/// Authenticates a user.
		/// </summary>
		/// <param name="domain">Domain</param>
		/// <param name="userName">User Name</param>
		/// <param name="password">Password</param>
		/// <returns>True if user is authenticated false otherwise.</returns>
		public virtual bool Authenticate(string domain, string userName, string password)
		{
			// The base never authenticates anyone; subclasses must override this to allow a
			// sign-in.
			return false;
		}

        /// <summary>
        /// Clears user SSWeb authentication
        /// </summary>
		protected virtual void Clear()
		{
			Authenticated = false;
			Username = string.Empty;
			Password = string.Empty;
			// Flags may be replaced by a subclass; a null array is skipped and an existing one is
			// reset in place, keeping its length.
			if (Flags != null)
			{
                for (var i = 0; i < Flags.Length; i++)
				{
					Flags[i] = false;
				}
			}
            SecurityLevel = AuthenticationSecurityLevel.User;
		}
	}
}
