/*
 * Turns one menu group XML node into HTML for Netscape 6 style browsers. A layout method opens the
 * group with RenderStart, hands each child that Util.IsNodeMenuItem accepts to RenderItem, and
 * closes it with RenderEnd; RenderItem wraps that node in a MenuItemNN6, which writes the cells.
 * The start group becomes a plain table. Every other group becomes a hidden, absolutely positioned
 * div around a table, so the client script can show and place it next to its parent item.
 */
using System.Web;
using System.Web.UI;
using System.Xml;

namespace ALSARO.WebControls.Navigation 
{
	/// <summary>
	/// Rendering class for Netscape 6.
	/// </summary>
	internal class MenuGroupNN6 : MenuGroupRenderBase 
	{
		public MenuGroupNN6 (XmlElement node, ASPnetMenu menu) :
			base (node, menu) 
		{}

		/// <summary>
		/// Horizontal layout: one table row holds all items, so each item becomes a cell of that
		/// row.
		/// </summary>
		public override void RenderHorizontal (HtmlTextWriter output) 
		{
			this.RenderStart(output);
			output.RenderBeginTag(HtmlTextWriterTag.Tr);

			for (int i = 0; i < GroupNode.ChildNodes.Count; i++) 
			{
				if (Util.IsNodeMenuItem(GroupNode.ChildNodes[i])) 
				{
					this.RenderItem(output, GroupNode.ChildNodes[i]);
				}
			}
			output.RenderEndTag();
			this.RenderEnd(output);
		}

		/// <summary>
		/// Vertical layout: each child node gets its own row, which is opened even when the child
		/// is not a menu item.
		/// </summary>
		public override void RenderVertical (HtmlTextWriter output) 
		{
			this.RenderStart(output);

			for (int i = 0; i < GroupNode.ChildNodes.Count; i++) 
			{
				output.RenderBeginTag(HtmlTextWriterTag.Tr);

				if (Util.IsNodeMenuItem(GroupNode.ChildNodes[i])) 
				{
					this.RenderItem(output, GroupNode.ChildNodes[i]);
				}

				output.RenderEndTag();
			}
			this.RenderEnd(output);
		}

		public override void RenderStart (HtmlTextWriter output) 
		{
			if (this.IsStartGroup()) 
			{
				// The table takes the group's ClientSideID as its id, which the client scripts use
				// to find the group; a default style wins over any CssClass.
				output.AddAttribute(HtmlTextWriterAttribute.Id, ClientSideID);

				if (this.useDefaultStyle()) 
				{
					output.AddAttribute(HtmlTextWriterAttribute.Class, "aspnmG");
				}
				else if (CssClass != null) 
				{
					output.AddAttribute(HtmlTextWriterAttribute.Class, CssClass);
				}

				output.AddAttribute(HtmlTextWriterAttribute.Cellspacing, this.ItemSpacing.ToString());

				if (Width != null) 
				{
					output.AddAttribute(HtmlTextWriterAttribute.Width, Width.ToString());
				}

				if (Height != null) 
				{
					output.AddAttribute(HtmlTextWriterAttribute.Height, Height.ToString());
				}

				output.AddAttribute(HtmlTextWriterAttribute.Cellpadding, "0");
				output.AddAttribute(HtmlTextWriterAttribute.Border, "0");

				// Only onmouseout is wired for the start group; ExpandDelay is passed to the
				// script, and the two nulls stand where subgroups pass their parent item and
				// grandparent group ids.
				string onMouseOutEvent  = "aspnm_groupMsOut('" + ClientSideID + "', null, null, " + Menu.ExpandDelay + ", event);";

				// netscape 6 doesn't fire onmouseover for group nodes other than startgroup
				// just onmouseout

				if (Menu.Enabled) 
				{
					output.AddAttribute("onmouseout", onMouseOutEvent);
				}
				
				output.RenderBeginTag(HtmlTextWriterTag.Table);
			}
			else 
			{
				// write string (no attribiutes possible)
				output.Write("<div ");
				// The div tag is written as raw text, so attributes queued with AddAttribute are
				// not used for it and stay pending for the inner table.
				output.Write("id=\"" + ClientSideID + "\" ");

				if (this.useDefaultStyle()) 
				{
					output.Write("class=\"aspnmG\" ");
				}
				else if (CssClass != null) 
				{
					output.Write("class=\"" + CssClass + "\" ");
				}

				string onMouseOverEvent = "aspnm_groupMsOver('" + ClientSideID + "')";
				// The collapse handler names the owning item (the group's parent node) and that
				// item's group (the grandparent node); both nodes must carry a ClientSideID
				// attribute, or reading Value throws.
				string onMouseOutEvent  = "aspnm_groupMsOut('" + ClientSideID + "', '" + GroupNode.ParentNode.Attributes["ClientSideID"].Value + "', '";
				onMouseOutEvent += GroupNode.ParentNode.ParentNode.Attributes["ClientSideID"].Value 
					+ "', " + Menu.ExpandDelay.ToString() + ", event)";

				// The subgroup starts hidden at 0,0 on a high z-index; the client script moves it
				// beside its item and shows it.
				output.Write("style=\"position:absolute;visibility:hidden;z-index:999;top:0px;left:0px;\" ");

				// netscape 6 doesn't fire onmouseover for group
				// nodes -> only output event handling if the mouse
				// ISN'T inside the menuContainer (startgroup)
				if (Menu.Enabled) 
				{
					output.Write("onmouseover=\"" + onMouseOverEvent + "\" ");
					output.Write("onmouseout=\"" + onMouseOutEvent + "\" ");
				}
				output.Write(">");

				// Pending attributes go on the table opened just below, inside the div.
				output.AddAttribute(HtmlTextWriterAttribute.Cellspacing, this.ItemSpacing.ToString());

				if (Width != null) 
				{
					output.AddAttribute(HtmlTextWriterAttribute.Width, Width.ToString());
				}

				if (Height != null) 
				{
					output.AddAttribute(HtmlTextWriterAttribute.Height, Height.ToString());
				}

				output.AddAttribute(HtmlTextWriterAttribute.Cellpadding, "0");
				output.AddAttribute(HtmlTextWriterAttribute.Border, "0");

				output.RenderBeginTag(HtmlTextWriterTag.Table);
			}
		}

		/// <summary>
		/// Must mirror RenderStart: the start group closes only its table, while a subgroup also
		/// closes the div written as raw text.
		/// </summary>
		public override void RenderEnd (HtmlTextWriter output) 
		{
			if (this.IsStartGroup()) 
			{
				output.RenderEndTag();
			}
			else 
			{
				output.RenderEndTag();
				output.Write("</div>");
			}
		}

		/// <summary>
		/// A new MenuItemNN6 is built for each item, and items whose IsVisible is false produce no
		/// output at all.
		/// </summary>
		public override void RenderItem (HtmlTextWriter output, XmlNode itemNode) 
		{
			MenuItemNN6 item = new MenuItemNN6((XmlElement) itemNode, this, Menu);

			// check visibility:
			if (item.IsVisible) 
			{
				item.Render(output);
			}
		}
	}
}
