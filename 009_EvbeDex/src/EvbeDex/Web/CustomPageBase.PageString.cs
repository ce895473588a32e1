using EvbeDex.Common;

namespace EvbeDex.Web
{
    public partial class CustomPageBase
    {
        /// <summary>
        /// The page's own resource string: the key is "&lt;code-behind type without its root
        /// namespace&gt;_&lt;ID&gt;", e.g. "Admin.frmLicensing_Error_FailedToContactService".
        /// </summary>
        public string PageString(string ID)
        {
            // The running page is a generated subclass of the code-behind class.
            string t = GetType().BaseType.FullName;
            t = t.Substring(t.IndexOf('.') + 1);
            return ResourceManager.GetGlobalResourceString(t + "_" + ID, t + "_");
        }
    }
}
