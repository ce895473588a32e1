using System;
using System.IO;
using System.Web;
using System.Web.UI;
using System.Web.UI.WebControls;
using System.Web.UI.HtmlControls;
namespace SSWeb.Admin.Popups
{
	/// <summary>
	/// FTP_File contains information about a file associated
	/// with a given FTP connection.
	/// </summary>
	public class FtpFile : FtpResource
	{
		/// <summary>
		/// Gets the image file that should be used to represent the file.
		/// </summary>
		/// <returns>A string that denotes the image file relative to the 
		/// webserver root.</returns>
		public override string GetImageFile()
		{
			string returnVal = "file.gif";
			try
			{
				switch (Path.GetExtension(this.FullPath).ToLowerInvariant())
				{
					case (".dll"):
						{
							returnVal = "dll.gif";
							break;
						}
					case (".aspx"):
						{
							returnVal = "aspx.gif";
							break;
						}
					case (".ascx"):
						{
							returnVal = "ascx.gif";
							break;
						}
					case (".cs"):
						{
							returnVal = "cs.gif";
							break;
						}
					case (".vb"):
						{
							returnVal = "vb.gif";
							break;
						}
					case (".config"):
						{
							returnVal = "config.gif";
							break;
						}
					case (".gif"):
						{
							returnVal = "gif.gif";
							break;
						}
					case (".jpg"):
						{
							returnVal = "jpg.gif";
							break;
						}
					case (".xml"):
						{
							returnVal = "xml.gif";
							break;
						}
					case (".js"):
						{
							returnVal = "js.gif";
							break;
						}
					case (".css"):
						{
							returnVal = "css.gif";
							break;
						}
				}
			}
			catch
			{ }
			return returnVal;
		}
	}
}
