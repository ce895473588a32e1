/*
 * Renders a menu item as fixed marker text only: each of the CSS, image and icon methods writes
 * its own literal label and emits no cell, attribute or event handler.
 */
using System.Web;
using System.Web.UI;
using System.Xml;

namespace ALSARO.WebControls.Navigation 
{
	/// <summary>
	/// Rendering class for Netscape 4.
	/// </summary>
	internal class MenuItemNN4: MenuItemRenderBase 
	{
		public MenuItemNN4 (XmlElement node, MenuGroupRenderBase parentGroup, ASPnetMenu menu) : 
			base (node, parentGroup, menu) 
		{}

		public override void RenderCssItem (HtmlTextWriter output) 
		{
			output.Write("MenuItemNN4 - CSS");
		}

		public override void RenderImageItem (HtmlTextWriter output) 
		{
			output.Write("MenuItemNN4 - Image");
		}

		public override void RenderIconItem (HtmlTextWriter output) 
		{
			output.Write("MenuItemNN4 - Icon");
		}
	}
}
