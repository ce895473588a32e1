
namespace SSWeb.HelperClasses
{
    /// <summary>
    /// Represents the three main areas of authentication security
    /// </summary>
    public enum AuthenticationSecurityLevel : int
    {
        /// <summary>
        /// Implicit values 0, 1, 2 follow declaration order, so inserting members renumbers later
        /// ones.
        /// </summary>
        SystemAdmin,
        DomainAdmin,
        User
    }
}
