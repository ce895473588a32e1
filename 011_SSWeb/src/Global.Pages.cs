using SSWeb.HelperClasses;

namespace SSWeb
{
    /// <summary>
    /// The part of the start that needs the pages' base class.
    /// </summary>
    public partial class Global
    {
        public static void SetApplicationNameAndVersion()
        {
            CustomPage.SetApplicationNameAndVersion();
        }

        static partial void StartPages()
        {
            CustomPage.RefreshApplicationFriendlyName();
        }
    }
}
