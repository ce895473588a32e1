namespace SStatSvc.Control
{
    /// <summary>
    /// Site FTP status code for the last failure (or no failure if operation was successful).
    /// </summary>
    public enum SiteFtpProcessFailureTypes
    {
        /// <summary>No error.</summary>
        None = 0,
        /// <summary>Connection to FTP server has failed.</summary>
        ConnectionFailed = 1,
        /// <summary>Login to FTP server has failed.</summary>
        LoginFailed = 2,
        /// <summary>Log file directory does not exist.</summary>
        DirectoryDoesNotExist = 3,
        /// <summary>Download of file failed.</summary>
        DownloadFailed = 4,
        /// <summary>No files were found on the server.</summary>
        NoFiles = 5,
        /// <summary>Unknown error.</summary>
        Unknown = 6,
    }
}
