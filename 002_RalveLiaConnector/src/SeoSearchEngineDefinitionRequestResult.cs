/*
 * Serializable result carrying download URLs, a file version, a success flag and a message.
 */
using System;

namespace RalveLia.Connector
{
    [Serializable]
    public class SeoSearchEngineDefinitionRequestResult
    {
        public string[] DownloadUrls = new string[0];
        public string FileVersion = "";
        /// <summary>
        /// Starts true, so a new instance reports success until set otherwise.
        /// </summary>
        public bool Success = true;
        public string Message = "";

    }
}
