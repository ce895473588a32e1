namespace SSWeb.Admin.Popups
{
    /// <summary>
    /// Object to handle ftp directories
    /// </summary>
    public class FtpDirectory : FtpResource
    {
        /// <summary>
        /// Gets the image associated with the resource type
        /// </summary>
        /// <returns>URL to the image</returns>
        public override string GetImageFile()
        {
            // Directories have no image; an empty string is returned.
            return "";
        }
    }
}
