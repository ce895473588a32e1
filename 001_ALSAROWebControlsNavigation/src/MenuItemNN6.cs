/*
 * Writes the HTML of one menu item for Netscape 6 style browsers as cells inside the row opened by
 * its MenuGroupNN6. RenderCssItem makes a single text cell. RenderIconItem nests a one-row table
 * with left icon, content and right icon cells, and calls RenderImageItem for the content when an
 * image is set. Each of these builds its inline JavaScript from generateSubGroupExpand,
 * generateSubGroupCollapse and generateClickCommand, adding class or image swaps. A grip item also
 * gets drag handlers and sets Menu.IsMovable. Attributes queued through
 * HtmlTextWriter.AddAttribute go onto the next tag opened, so where a call sits decides which
 * element it lands on.
 */
using System;
using System.Web;
using System.Web.UI;
using System.Xml;

namespace ALSARO.WebControls.Navigation 
{
	/// <summary>
	/// Rendering class for Netscape 6+ browsers.
	/// </summary>
	internal class MenuItemNN6 : MenuItemRenderBase 
	{
		public MenuItemNN6 (XmlElement node, MenuGroupRenderBase parentGroup, ASPnetMenu menu) : 
			base (node, parentGroup, menu) 
		{}

		/// <summary>
		/// Renders a css item with no images
		/// </summary>
		public override void RenderCssItem (HtmlTextWriter output) 
		{
			output.AddAttribute(HtmlTextWriterAttribute.Class, CssClass);
			if (Alt != null) 
			{
				output.AddAttribute(HtmlTextWriterAttribute.Title, Alt);
			}

			string onMouseOverEvent = "";
			string onMouseOutEvent = "";
			string onMouseDownEvent = "";
			string onClickEvent = "";

			// All attributes queued from here up to RenderBeginTag(Td) end up on the single cell.
			output.AddAttribute(HtmlTextWriterAttribute.Style, "cursor:default;border-style:none;");

			// no mouse over CSS needed ?
			if (CssClassOver != null) 
			{
				// The class swap comes first and the subgroup expand call is appended. Example:
				// CssClass "item", CssClassOver "itemOver" and no subgroup give onmouseover
				// "this.className='itemOver';" and onmouseout "this.className='item';".
				onMouseOverEvent = "this.className='" + CssClassOver + "';";
				onMouseOutEvent = "this.className='" + CssClass + "';";
			}

			onMouseOverEvent += this.generateSubGroupExpand();
			onMouseOutEvent  += this.generateSubGroupCollapse();

			// A grip item drags the whole menu: mousedown starts dragging by the menu's ClientID,
			// mouseup stops it, and the menu is marked movable.
			if (ItemType == "grip") 
			{
				onMouseOverEvent += "this.style.cursor='move';";
				onMouseDownEvent = "aspnm_startDragging('" + Menu.ClientID + "', event);";
				output.AddAttribute("onmouseup", "aspnm_stopDragging(event);");
				Menu.IsMovable = true;
			}

			// no mouse over needed ?
			if (onMouseOverEvent != "") 
			{
				// onmouseout is written together with onmouseover, so a collapse string is dropped
				// whenever the over string is empty.
				output.AddAttribute("onmouseover", onMouseOverEvent);
				output.AddAttribute("onmouseout", onMouseOutEvent);
			}

			if (CssClassDown != null) 
			{
				// The pressed class is appended after any drag start, so a grip item with
				// CssClassDown does both on mousedown.
				onMouseDownEvent += "this.className='" + CssClassDown + "';";
			}

			// any mouse down CSS ?
			if (onMouseDownEvent != null) 
			{
				output.AddAttribute("onmousedown", onMouseDownEvent);
			}

			// An empty click command means no onclick attribute is written.
			onClickEvent = this.generateClickCommand();
			if (onClickEvent != "") 
			{
				output.AddAttribute(HtmlTextWriterAttribute.Onclick, onClickEvent);
			}

			// TD start
			if (Width != null) 
			{
				output.AddAttribute(HtmlTextWriterAttribute.Width, Width.ToString());
			}
			if (Height != null) 
			{
				output.AddAttribute(HtmlTextWriterAttribute.Height, Height.ToString());
			}
			if (ClientSideID != null) 
			{
				output.AddAttribute(HtmlTextWriterAttribute.Id, ClientSideID);
			}

			// check if alignment other than the default position
			// was set
			if (TextAlign != null) 
			{
				output.AddAttribute(HtmlTextWriterAttribute.Align, TextAlign);
			}
				
			output.RenderBeginTag(HtmlTextWriterTag.Td);
			if (NoWrap) 
			{
				// Label is written as is, without HTML encoding, so it may hold markup.
				output.Write("<nobr>" + Label + "</nobr>");
			}
			else 
			{
				output.Write(Label);
			}
			output.RenderEndTag();
		}

		/// <summary>
		/// Renders an image item with no side icons
		/// </summary>
		public override void RenderIconItem (HtmlTextWriter output) 
		{
			// TD start
			if (Width != null) 
			{
				// These size and title attributes go on the outer cell, since they are queued
				// before RenderBeginTag(Td).
				output.AddAttribute(HtmlTextWriterAttribute.Width, Width.ToString());
			}

			if (Height != null) 
			{
				output.AddAttribute(HtmlTextWriterAttribute.Height, Height.ToString());
			}

			if (Alt != null) 
			{
				output.AddAttribute(HtmlTextWriterAttribute.Title, Alt);
			}
			output.RenderBeginTag(HtmlTextWriterTag.Td);
			// Queued after the cell is opened, so this style and the id, spacing and size
			// attributes below go on the nested table.
			output.AddAttribute(HtmlTextWriterAttribute.Style, "cursor:default;");

			// TABLE
			output.AddAttribute(HtmlTextWriterAttribute.Id, ClientSideID);
			output.AddAttribute(HtmlTextWriterAttribute.Cellpadding, "0");
			output.AddAttribute(HtmlTextWriterAttribute.Cellspacing, "0");
			output.AddAttribute(HtmlTextWriterAttribute.Border, "0");

			// width attribut of the whole item
			if (Width != null) 
			{
				output.AddAttribute(HtmlTextWriterAttribute.Width, Width.ToString());
			}
			else 
			{
				// Without a Width the nested table fills its cell.
				output.AddAttribute(HtmlTextWriterAttribute.Width, "100%");
			}

			if (Height != null) 
			{
				output.AddAttribute(HtmlTextWriterAttribute.Height, Height.ToString());
			}

			string leftIconId;
			if (LeftIcon != null) 
			{
				// PictureCount is shared by the whole menu and is raised before each use, so icon
				// ids stay distinct. Example: ClientID "m1" and count 4 give left "m1_icon_5" and
				// right "m1_icon_6".
				Menu.PictureCount++;
				leftIconId = Menu.ClientID + "_icon_" + Menu.PictureCount.ToString();
			} 
			else 
			{
				leftIconId = null;
			}

			string rightIconId;
			if (RightIcon != null) 
			{
				Menu.PictureCount++;
				rightIconId = Menu.ClientID + "_icon_" + Menu.PictureCount.ToString();
			}
			else 
			{
				rightIconId = null;
			}

			string onMouseOverEvent = "";
			string onMouseOutEvent = "";
			string onMouseDownEvent = "";


			// The expand, collapse, drag and click handlers are queued for the nested table, so
			// they act on the whole item, icons included.
			onMouseOverEvent += this.generateSubGroupExpand();
			onMouseOutEvent  += this.generateSubGroupCollapse();

			if (ItemType == "grip") 
			{
				onMouseOverEvent += "this.style.cursor='move';";
				onMouseDownEvent += "aspnm_startDragging('" + Menu.ClientID + "', event);";
				output.AddAttribute("onmouseup", "aspnm_stopDragging(event);");
				Menu.IsMovable = true;
			}

			// no mouse over needed ?
			if (onMouseOverEvent != "") 
			{
				output.AddAttribute("onmouseover", onMouseOverEvent);
				output.AddAttribute("onmouseout", onMouseOutEvent);
			}

			if (onMouseDownEvent != null) 
			{
				output.AddAttribute("onmousedown", onMouseDownEvent);
			}

			string onClickEvent = this.generateClickCommand();
			if (onClickEvent != "") 
			{
				output.AddAttribute(HtmlTextWriterAttribute.Onclick, onClickEvent);
			}

			output.RenderBeginTag(HtmlTextWriterTag.Table);

			// css stuff
			if (CssClass != null) 
			{
				// Class and class swap are queued before RenderBeginTag(Tr), so they apply to the
				// row.
				output.AddAttribute(HtmlTextWriterAttribute.Class, CssClass);
			}

			if (CssClassOver != null) 
			{
				output.AddAttribute("onmouseover", "this.className='" + CssClassOver + "';");
				output.AddAttribute("onmouseout", "this.className='" + CssClass + "';");
			}

			output.RenderBeginTag(HtmlTextWriterTag.Tr);

			if (this.LeftIcon != null) 
			{
				// The left cell uses the group's widest left icon, so the items of a group line
				// up; width and height are written only when the node has those attributes.
				output.Write("<td style=\"padding:0;\" width=\"" + ParentGroup.MaxLeftIconWidth + "\"><img id=\"" + leftIconId + "\" src=\"" + LeftIcon + "\" border=\"0\" alt=\"\"");
				if (ItemNode.Attributes["LeftIconWidth"] != null) 
				{
					output.Write(" width=\"" + LeftIconWidth.ToString() + "\"");
				}
				if (ItemNode.Attributes["LeftIconHeight"] != null) 
				{
					output.Write(" height=\"" + LeftIconHeight.ToString() + "\"");
				}
				output.Write(" /></td>");
			}
			else if (ParentGroup.MaxLeftIconWidth != 0) 
			{
				// When this item has no left icon but another in the group does, a hidden "*"
				// fills a cell of the same width to keep the columns aligned.
				output.Write("<td style=\"padding:0;\" width=\"" + ParentGroup.MaxLeftIconWidth + "\"><span style=\"visibility:hidden;\">*</span></td>");
			}

			// -------- the content cell ------------------------
			if (Image != null) 
			{
				// An image replaces the text cell; RenderImageItem writes its own td.
				this.RenderImageItem(output);
			}
			else 
			{
				// The content cell repeats the class and class swap that are also on the row.
				output.Write("<td style=\"border-style:none;\" class=\"" + CssClass + "\" ");
				
				if (CssClassOver != null) 
				{
					output.Write("onmouseover=\"this.className='" + CssClassOver + "';\" onmouseout=\"this.className='" + CssClass + "';\"");
				}

				// check if alignment other than the default position
				// was set
				if (TextAlign != null) 
				{
					output.Write(" align=\"" + TextAlign + "\"");
				}

				if (NoWrap) 
				{
					output.Write("><nobr>" + Label + "</nobr></td>");
				}
				else
				{
					output.Write(">" + Label + "</td>");
				}
			}
			// --------------------------------------------------

			if (RightIcon != null) 
			{
				// Same alignment rule as the left icon, using the widest right icon of the group.
				output.Write("<td align=\"right\" style=\"padding:0;\" width=\"" + ParentGroup.MaxRightIconWidth + "\"><img id=\"" + rightIconId + "\" src=\"" + RightIcon + "\" border=\"0\" alt=\"\"");
				if (ItemNode.Attributes["RightIconWidth"] != null) 
				{
					output.Write(" width=\"" + RightIconWidth.ToString() + "\"");
				}
				if (ItemNode.Attributes["RightIconHeight"] != null) 
				{
					output.Write(" height=\"" + RightIconHeight.ToString() + "\"");
				}
				output.Write(" /></td>");
			}
			else if (ParentGroup.MaxRightIconWidth != 0) 
			{
				output.Write("<td align=\"right\" style=\"padding:0;\" width=\"" + ParentGroup.MaxRightIconWidth + "\"><span style=\"visibility:hidden;\">*</span></td>");
			}
			// These close the row, the nested table and the outer cell, in that order.
			output.RenderEndTag();

			output.RenderEndTag();
			output.RenderEndTag();
		}

		/// <summary>
		/// Renders an menu item with an image as content
		/// </summary>
		public override void RenderImageItem (HtmlTextWriter output) 
		{
			// The image cell is built as one string and written at the end with a single Write,
			// without AddAttribute.
			string itemContent = "<td";
			if (Width != null) 
			{
				itemContent += " width=\"" + Width.ToString() + "\"";
			}
			if (Height != null) 
			{
				itemContent += " height=\"" + Height.ToString() + "\"";
			}
			if (Alt != null) 
			{
				output.AddAttribute(HtmlTextWriterAttribute.Title, Alt);
			}
			if (ClientSideID != null) 
			{
				itemContent += " id=\"" + ClientSideID + "\"";
			}

			string onMouseOverEvent = "";
			string onMouseOutEvent  = "";
			string onMouseDownEvent = "";
			string onMouseUpEvent   = "";

			// The expand and collapse strings go on the td, so the subgroup opens when the pointer
			// enters the cell.
			onMouseOverEvent = this.generateSubGroupExpand();
			onMouseOutEvent  = this.generateSubGroupCollapse();

			if (onMouseOverEvent != "") 
			{
				itemContent += " onmouseover=\"" + onMouseOverEvent + "\"";
				itemContent += " onmouseout=\"" + onMouseOutEvent + "\"";				
			}

			itemContent += ">";

			string clickCommand = this.generateClickCommand();
			if (clickCommand != "") 
			{
				// The click command runs through a javascript: link around the image rather than
				// an onclick attribute.
				itemContent += "<a href=\"javascript:" + clickCommand + "\">";
			}

			itemContent += "<img src=\"" + Image + "\" border=\"0\"";
			if (Width != null) 
			{
				itemContent += " width=\"" + Width.ToString() + "\"";
			}
			if (Height != null) 
			{
				itemContent += " height=\"" + Height.ToString() + "\"";
			}
			if (CssClass != null) 
			{
				itemContent += " class=\"" + CssClass + "\"";
			}
			itemContent += " alt=\"" + ((Alt == null) ? "" : Alt) + "\"";

			if (ImageOver != null) 
			{
				// When ImageOver is set, the image's handlers swap its src instead, while the cell
				// keeps the expand and collapse calls.
				onMouseOverEvent = "this.src='" + ImageOver + "';";
				onMouseOutEvent = "this.src='" + Image + "';";
			}

			if (ItemType == "grip") 
			{
				onMouseOverEvent += "this.style.cursor='move';";
				onMouseDownEvent  = "aspnm_startDragging('" + Menu.ClientID + "', event);";
				onMouseUpEvent    = "aspnm_stopDragging(event);";
				Menu.IsMovable = true;
			}

			// no mouse over needed ?
			if (onMouseOverEvent != "") 
			{
				// These are the img's own handlers, separate from those written on the td above.
				itemContent += " onmouseover=\"" + onMouseOverEvent + "\"";
				itemContent += " onmouseout=\"" + onMouseOutEvent + "\"";
			}

			if (ImageDown != null) 
			{
				onMouseDownEvent += "this.src='" + ImageDown + "';";
			}

			if (onMouseDownEvent != "") 
			{
				itemContent += " onmousedown=\"" + onMouseDownEvent + "\"";
			}

			if (onMouseUpEvent != "") 
			{
				itemContent += " onmouseup=\"" + onMouseUpEvent + "\"";
			}

			itemContent += " />";

			if (clickCommand != "") 
			{
				itemContent += "</a>";
			}

			itemContent += "</td>";

			output.Write(itemContent);
		}

		/// <summary>
		/// Generates the command string (to be used in the onmouseover event handler)
		/// needed to popup the subgroup of a menu item in a browser
		/// dependent way.
		/// </summary>
		protected string generateSubGroupExpand () 
		{
			string onMouseOverEvent = "";

			// A subgroup handler is only made for an enabled menu, outside rendering level 0, and
			// for an item that has a child group.
			if (Menu.Enabled && Menu.CurrentRenderingLevel != 0 && Util.ItemNodeHasSubgroup(ItemNode)) 
			{
				string expandDirection;

				// The child group's ExpandDirection is used only in FreeStyle, lowercased; items
				// of the start group in ClassicHorizontal open "belowleft"; all others open
				// "rightdown".
				if (Util.FindChildGroupNode(ItemNode).Attributes["ExpandDirection"] != null 
					&& Menu.MenuStyle == ASPnetMenuStyle.FreeStyle) 
				{
					// state expand direction
					expandDirection = Util.FindChildGroupNode(ItemNode).Attributes["ExpandDirection"].Value.ToLower();
				}
				else if (ItemNode.ParentNode == Menu.StartGroupNode && Menu.MenuStyle == ASPnetMenuStyle.ClassicHorizontal) 
				{
					expandDirection = "belowleft";
				}
				else 
				{
					expandDirection = "rightdown";
				}

				string expandOffsetX = "0";
				string expandOffsetY = "0";

				if (Util.FindChildGroupNode(ItemNode).Attributes["ExpandOffsetX"] != null) 
				{
					// Offsets are inserted unquoted into the script and default to "0", so any
					// attribute value must be a valid JavaScript number.
					expandOffsetX = Util.FindChildGroupNode(ItemNode).Attributes["ExpandOffsetX"].Value;
				}

				if (Util.FindChildGroupNode(ItemNode).Attributes["ExpandOffsetY"] != null) 
				{
					expandOffsetY = Util.FindChildGroupNode(ItemNode).Attributes["ExpandOffsetY"].Value;
				}

				// generate expandEffect
				this.getExpandEffect();

				// generate event handler code
				onMouseOverEvent = " aspnm_itemMsOver('" + ClientSideID + "', '";
				// Example: item "i1", child group "g1", direction "rightdown", no offsets and
				// ExpandDelay 200 give " aspnm_itemMsOver('i1', 'g1', 'rightdown', 0, 0, 200);".
				onMouseOverEvent += Util.FindChildGroupNode(ItemNode).Attributes["ClientSideID"].Value + "', '";
				onMouseOverEvent += expandDirection + "', ";
				onMouseOverEvent += expandOffsetX + ", ";
				onMouseOverEvent += expandOffsetY + ", ";
				onMouseOverEvent += Menu.ExpandDelay.ToString() + ");";
					
			}

			return onMouseOverEvent;
		}
	
		/// <summary>
		/// Generates the command string (to be used in the onmouseout event handler)
		/// needed to collapse the subgroup of a menu item in a browser
		/// dependent way.
		/// </summary>
		protected string generateSubGroupCollapse () 
		{
			// Uses the same conditions as generateSubGroupExpand, so an item gets both handlers or
			// neither.
			string onMouseOutEvent = "";
			
			if (Menu.Enabled && Menu.CurrentRenderingLevel != 0 && Util.ItemNodeHasSubgroup(ItemNode)) 
			{
				// Example: item "i1" in group "g0" with child group "g1" and ExpandDelay 200 gives
				// "aspnm_itemMsOut('i1', 'g0', 'g1', 200, event);".
				onMouseOutEvent = "aspnm_itemMsOut('" + ClientSideID + "', '";
				onMouseOutEvent += ParentGroup.ClientSideID + "', '";
				onMouseOutEvent += Util.FindChildGroupNode(ItemNode).Attributes["ClientSideID"].Value + "', ";
				onMouseOutEvent += Menu.ExpandDelay.ToString() + ", event);";
			}

			return onMouseOutEvent;
		}
	}
}
