/*
 * Returns an XML list of one directory on a configured remote server, for a tree-view callback, to
 * system administrators only. Page_Load takes a directory path, a numeric server id and a
 * connection value from the query string. It fetches the entries through
 * RemoteServerResource.GetDirectoryElements and writes them as item elements, directories first.
 * Each directory's ContentCallbackUrl calls this page again for that subfolder and passes the
 * server id and connection value along. The XML is built in memory, read back as a string and
 * written as the response.
 */
using System;
using System.ComponentModel;
using System.Web;
using System.Web.Security;
using System.Xml;
using EvbeDex.Web;
using System.Text;
using System.Globalization;
using SSWeb.HelperClasses;

namespace SSWeb.Admin.Popups
{
    public class XmlForRemoteFileBrowser : System.Web.UI.Page
    {
        private void Page_Load(object sender, System.EventArgs e)
        {
            // The single-argument Response.Redirect ends the response, so the listing below is
            // never produced for a visitor who is not a system administrator.
            if (!HelperClasses.Authentication.SystemAdminLoggedIn)
                Response.Redirect(EvbeDex.Web.WebPath.VirtualAppPath);

            Response.Clear();
            Response.ClearHeaders();
            Response.ContentType = "text/xml";
            System.IO.MemoryStream memStream = new System.IO.MemoryStream();
            XmlTextWriter writer = new XmlTextWriter(memStream, System.Text.Encoding.UTF8);

            writer.WriteStartDocument();
            writer.WriteStartElement("items");

            // Not lower-cased: a path keeps its case where the file system tells case apart.
            string directoryPath = Request.QueryString["d"];
            // This parse sits outside the try, so a missing or non-numeric s throws instead of
            // returning an empty items list.
            int serverId = int.Parse(Request.QueryString["s"]);
            string connectionAppendix = Request.QueryString["c"];

            try
            {
                RemoteServerResource[] remoteServerResources = RemoteServerResource.GetDirectoryElements(serverId, directoryPath);

                foreach(RemoteServerResource resource in remoteServerResources)
                    if (resource is RemoteServerDirectory)
                    {
                        writer.WriteStartElement("item");
                        writer.WriteAttributeString("Text", resource.Name);
                        writer.WriteAttributeString("ClientSideCommand", "Store(\"" + HttpUtility.UrlEncode(resource.FullPath) + "\")");
                        // For FullPath "C:\Data" the d value becomes "C%3a%5cData"; c is appended
                        // exactly as received.
                        writer.WriteAttributeString("ContentCallbackUrl", "XmlForRemoteFileBrowser.aspx?d=" + HttpUtility.UrlEncode(resource.FullPath) + "&s=" + serverId + "&c=" + connectionAppendix);
                        writer.WriteEndElement();
                    }

                // Files get no ContentCallbackUrl, so they stay leaves, and Store receives each
                // file's own full path.
                foreach(RemoteServerResource resource in remoteServerResources)
                    if (resource is RemoteServerFile)
                    {
                        writer.WriteStartElement("item");
                        writer.WriteAttributeString("Text", resource.Name);
                        writer.WriteAttributeString("ClientSideCommand", "Store(\"" + HttpUtility.UrlEncode(resource.FullPath) + "\")");
                        string image = resource.GetImageFile();
                        // An empty string from GetImageFile switches to a 3x3 spacer image from
                        // the selected skin.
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

            // Any exception while listing is swallowed, so the reply is still a closed items
            // element containing whatever items were written before it.
            writer.WriteEndElement();
            writer.WriteEndDocument();
            writer.Flush();

            // Rewinding is needed before ReadToEnd, which turns the UTF-8 bytes back into the
            // string written to the response.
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
