/*
 * Renders a menu group only as fixed marker text: both layout methods write the literal
 * "MenuGroupNN4" instead of markup, and the start, end and item hooks write empty strings, so no
 * table, item cell or client-side handler is produced.
 */
using System.Web;
using System.Web.UI;
using System.Xml;


namespace ALSARO.WebControls.Navigation 
{
	/// <summary>
	/// Rendering class for Netscape 4.
	/// </summary>
	internal class MenuGroupNN4 : MenuGroupRenderBase 
	{
		public MenuGroupNN4 (XmlElement node, ASPnetMenu menu) :
			base (node, menu) 
		{}

		public override void RenderHorizontal (HtmlTextWriter output) 
		{
			output.Write("MenuGroupNN4");
		}

		public override void RenderVertical (HtmlTextWriter output) 
		{
			output.Write("MenuGroupNN4");
		}

		public override void RenderStart (HtmlTextWriter output) 
		{
			output.Write("");
		}

		public override void RenderEnd (HtmlTextWriter output) 
		{
			output.Write("");
		}

		public override void RenderItem (HtmlTextWriter output, XmlNode itemNode) 
		{
			output.Write("");
		}
	}
}
