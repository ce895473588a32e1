using SSWeb.HelperClasses;
using System.IO;
using System.Web.Security;
using System.Web.UI;
using System.Web.UI.WebControls;
using System.Web.UI.WebControls.WebParts;
using System.Web.UI.HtmlControls;

namespace SSWeb.Admin.Popups
{
    /// <summary>
    /// To implement add other getimagefile like FtpFile... for extended class
    /// following functions need to be implemented
    /// </summary>
    public class FtpResource
    {
        /// <summary>
        /// Both fields default to empty rather than null so callers can use them without a null
        /// check.
        /// </summary>
        public string FullPath = "";
        public string Name = "";

        /// <summary>
        /// Return the Ftp resource status image name
        /// </summary>
        public virtual string GetImageFile()
        {
            // Default image for a plain file; subclasses override this to show a different image.
            return "File.gif";
        }
    }
}
