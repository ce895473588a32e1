/*
 * Returns an XML list of the contents of one FTP directory, for a tree-view callback, to system
 * administrators only. Page_Load reads the server, port, credentials, directory and wildcard from
 * the request. It passes them to FTPResource.GetDirectoryElements and writes one item element per
 * entry. Directories come first, and each carries a ContentCallbackUrl back to this page so the
 * client can expand it. Files follow, each with an image, and the finished document is sent as the
 * response.
 */
using System;
using System.ComponentModel;
using System.Web;
using System.Web.Security;
using System.Xml;
using EvbeDex.Web;
using SSWeb.HelperClasses;
using System.Text;

namespace SSWeb.Admin.Popups
{
    public class XmlForFTPFileBrowser : System.Web.UI.Page
    {
        private void Page_Load(object sender, System.EventArgs e)
        {
            // Response.Redirect with a single argument ends the response, so nothing below runs
            // for anyone who is not a logged-in system administrator.
            if (!Authentication.SystemAdminLoggedIn)
                Response.Redirect(EvbeDex.Web.WebPath.VirtualAppPath);

            Response.Clear();
            Response.ClearHeaders();
            Response.ContentType = "text/xml";
            System.IO.MemoryStream memStream = new System.IO.MemoryStream();
            XmlTextWriter writer = new XmlTextWriter(memStream, System.Text.Encoding.UTF8);

            writer.WriteStartDocument();
            writer.WriteStartElement("items");

            string serverName = Request["s"];
            // int.Parse sits outside the try, so a missing or non-numeric pt throws here instead
            // of producing an empty items list.
            int port = int.Parse(Request["pt"]);
            string userName = Request["u"];
            string password = Request["p"];
            string directoryPath = Request["d"];
            string wildCardFilter = Request["w"];

            try
            {
                // directoryPath is passed by ref, so the value later stored for files is whatever
                // this call leaves in it.
                FTPResource[] ftpResources  = FTPResource.GetDirectoryElements(serverName, port, userName, password, ref directoryPath, wildCardFilter);

                // Two passes over the same array put every directory ahead of every file.
                foreach(FTPResource resource in ftpResources)
                    if (resource is FTPDirectory)
                    {
                        writer.WriteStartElement("item");
                        writer.WriteAttributeString("Text", resource.Name);
                        writer.WriteAttributeString("ClientSideCommand", "Store(\"" + HttpUtility.UrlEncode(resource.FullPath) + "\")");
                        // The child URL repeats every query value and adds a trailing slash to the
                        // path; for FullPath "/pub" the d value becomes "%2fpub%2f".
                        writer.WriteAttributeString("ContentCallbackUrl", "XmlForFTPFileBrowser.aspx?s=" + HttpUtility.UrlEncode(serverName) + "&pt=" + port + "&u=" + HttpUtility.UrlEncode(userName) + "&p=" + HttpUtility.UrlEncode(password) + "&d=" + HttpUtility.UrlEncode(resource.FullPath + "/") + "&w=" + HttpUtility.UrlEncode(wildCardFilter));
                        writer.WriteEndElement();
                    }

                foreach(FTPResource resource in ftpResources)
                    if (resource is FTPFile)
                    {
                        writer.WriteStartElement("item");
                        writer.WriteAttributeString("Text", resource.Name);
                        writer.WriteAttributeString("ClientSideCommand", "Store(\"" + HttpUtility.UrlEncode(directoryPath) + "\")");
                        string image = resource.GetImageFile();
                        // When GetImageFile returns an empty string, a 3x3 spacer from the
                        // selected skin stands in for the icon.
                        if (image != "")
                            writer.WriteAttributeString("ImageUrl", image);
                        else
                        {
                            writer.WriteAttributeString("ImageUrl", Global.SelectedSkinVPath + "Images/Tree/TreeSpacer.gif");
                            writer.WriteAttributeString("ImageHeight", "3");
                            writer.WriteAttributeString("ImageWidth", "3");
                        }
                        writer.WriteEndElement();
                    }
            }
            catch
            {
            }

            // Any exception while listing is caught and ignored, so the reply is still a closed
            // items element holding whatever items were written before the failure.
            writer.WriteEndElement();
            writer.WriteEndDocument();
            writer.Flush();

            // The stream must be rewound before reading; the reader decodes the UTF-8 bytes into
            // the string that Response.Write sends.
            memStream.Seek(0, System.IO.SeekOrigin.Begin);
            System.IO.StreamReader reader = new System.IO.StreamReader(memStream);
            string xmlContent  = reader.ReadToEnd();
            reader.Close();
            memStream.Close();

            Response.Write(xmlContent);
        }
        
        #region Web Form Designer generated code
        override protected void OnInit(EventArgs e)
        {
            //
            // CODEGEN: This call is required by the ASP.NET Web Form Designer.
            //
            InitializeComponent();
            base.OnInit(e);
        }
        
        /// <summary>
        ///		Required method for Designer support - do not modify
        ///		the contents of this method with the code editor.
        /// </summary>
        private void InitializeComponent()
        {    
            this.Load += new System.EventHandler(this.Page_Load);
        }
        #endregion
    }
}
