/*
 * Serves an XML list of tree items for one directory of the active account's site, filtered by a
 * date range taken from the query string. Directories are written first, each with a callback URL
 * back to this page for its subdirectory, so the tree can load that level on demand. Files follow,
 * each with a client-side command and an icon. The XML is built in memory and then written as the
 * whole response.
 */
namespace SSWeb.Client.Popups
{
	using System;
	using System.Web;
	using System.IO;
	using System.Text;
	using System.Xml;
	using System.Globalization;
	using System.Web.SessionState;
	using System.Web.Security;
	using System.Web.UI;
	using System.Web.UI.WebControls;
	using System.Web.UI.HtmlControls;
	using EvbeDex.Common;

	public class XmlFromSitePaths : System.Web.UI.Page
	{
		#region Page Load
		private void Page_Load(object sender, System.EventArgs e)
		{
			Response.Clear();
			Response.ClearHeaders();
			Response.ContentType = "text/xml";

			MemoryStream   objMemoryStream	= new MemoryStream();
			XmlTextWriter  writer			= new XmlTextWriter(objMemoryStream, System.Text.Encoding.UTF8);
			writer.WriteStartDocument();
			writer.WriteStartElement("items");

			string parentDir = Request.QueryString["dir"];
			// DateTime.Parse throws on a missing or malformed date, and this runs before the try,
			// so such a request gets no XML list.
			DateTime dtStart = DateTime.Parse(Request.QueryString["dtStart"]);
			DateTime dtEnd = DateTime.Parse(Request.QueryString["dtEnd"]);

			try
			{
				int iSiteID = HelperClasses.Authentication.ActiveAccount.SiteID;
			
				SiteResource[] arrDirResources = SiteResource.GetDirectoryElements(parentDir, iSiteID, dtStart, dtEnd);

				// Two passes over the same array put every directory ahead of every file, whatever
				// order the lookup returns.
				foreach (SiteResource oDirResource in arrDirResources)
				{
				    if (oDirResource is SiteDirectory)
					{
						writer.WriteStartElement("item");
						writer.WriteAttributeString("Text", oDirResource.Name);
						// The trailing slash marks the child as a directory, and the dates are
						// written as yyyy-MM-dd so the child request can parse them again.
						writer.WriteAttributeString("ContentCallbackUrl", string.Format("XmlFromSitePaths.aspx?dir={0}&dtStart={1}&dtEnd={2}", HttpUtility.UrlEncode(oDirResource.FullPath + "/"), dtStart.ToString("yyyy-MM-dd"), dtEnd.ToString("yyyy-MM-dd")));
						writer.WriteEndElement();
					}
				}

				foreach (SiteResource oDirResource in arrDirResources)
				{
					if (oDirResource is SiteFile)
					{
						writer.WriteStartElement("item");
						writer.WriteAttributeString("Text", oDirResource.Name);
						writer.WriteAttributeString("ClientSideCommand", string.Format("Store(\"{0}\")", HttpUtility.UrlEncode(oDirResource.FullPath)));

						string sTreeImageFile = oDirResource.GetImageFile();
						// An empty image path falls back to a 3 by 3 spacer from the selected
						// skin.
						if (sTreeImageFile != "")
							writer.WriteAttributeString("ImageUrl", sTreeImageFile);
						else
						{
							writer.WriteAttributeString("ImageUrl", Global.SelectedSkinVPath + "Images/Tree/TreeSpacer.gif");
							writer.WriteAttributeString("ImageHeight", "3");
							writer.WriteAttributeString("ImageWidth", "3");
						}
						writer.WriteEndElement();
					}
				}
			}
			catch {}

			// Errors in the lookup are swallowed, so the root element is still closed and sent.
			writer.WriteEndElement();
			writer.WriteEndDocument();
			writer.Flush();
			// The stream is rewound first, or ReadToEnd would start at the end and return nothing.
			objMemoryStream.Seek(0, SeekOrigin.Begin);
			StreamReader objStreamReader = new StreamReader(objMemoryStream);
			string strXML				 = null;
            strXML						 = objStreamReader.ReadToEnd();
			objStreamReader.Close();
			objMemoryStream.Close();
			
			Response.Write(strXML);
		}
		#endregion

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
		/// Required method for Designer support - do not modify
		/// the contents of this method with the code editor.
		/// </summary>
		private void InitializeComponent()
		{    
			this.Load += new System.EventHandler(this.Page_Load);
		}
		#endregion
	}
}
