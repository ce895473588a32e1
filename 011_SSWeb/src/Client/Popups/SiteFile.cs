/*
 * Chooses an icon file name for a site file from the extension of its FullPath. The extension is
 * lower-cased, so ".DLL" and ".dll" map to the same icon. Each known extension maps to a GIF named
 * after it, and any other extension falls back to "file.gif".
 */
using System;
using System.IO;
using System.Web;
using RalveLia.Config.ConfigFiles;
using RalveLia.Config.Remoting.POCO;
using SSWeb.HelperClasses;

namespace SSWeb.Client.Popups
{
    /// <summary>
    /// Summary description for SiteFile.
    /// </summary>
    public class SiteFile : SiteResource
    {
        public override string GetImageFile()
        {
            string imageFile;
            try
            {
                // Path.GetExtension keeps the leading dot and returns empty when there is no
                // extension, which falls to default. A null FullPath gives null and also reaches
                // default. For example, "/bin/App.DLL" yields ".dll" and so "dll.gif".
                var extension = Path.GetExtension(FullPath)?.ToLowerInvariant();

                switch (extension)
                {
                    case ".dll":
                        imageFile = "dll.gif";
                        break;

                    case ".aspx":
                        imageFile = "aspx.gif";
                        break;

                    case ".ascx":
                        imageFile = "ascx.gif";
                        break;

                    case ".cs":
                        imageFile = "cs.gif";
                        break;

                    case ".vb":
                        imageFile = "vb.gif";
                        break;

                    case ".config":
                        imageFile = "config.gif";
                        break;

                    case ".gif":
                        imageFile = "gif.gif";
                        break;

                    case ".jpg":
                        imageFile = "jpg.gif";
                        break;

                    case ".xml":
                        imageFile = "xml.gif";
                        break;

                    case ".js":
                        imageFile = "js.gif";
                        break;

                    case ".css":
                        imageFile = "css.gif";
                        break;

                    default:
                        imageFile = "file.gif";
                        break;
                }
            }
            catch
            {
                // Path.GetExtension can throw for paths with invalid characters, and such paths
                // also get the generic icon.
                imageFile = "file.gif";
            }

            return imageFile;
        }
    }
}
