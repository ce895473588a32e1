/*
 * Writes a single menu item as table-cell markup with no client-side script. RenderCssItem emits a
 * text cell and can wrap the label in a link. RenderImageItem builds an image cell as one string.
 * RenderIconItem wraps either of these in a nested table between left and right icon cells, taking
 * the icon column widths from the parent group's MaxLeftIconWidth and MaxRightIconWidth so the
 * cells line up across the items of one group.
 */
namespace ALSARO.WebControls.Navigation {
  using System.Xml;
  using System.Web.UI;

  internal class MenuItemDefault : MenuItemRenderBase {
    public MenuItemDefault(XmlElement node, MenuGroup parentGroup, ASPnetMenu menu) : base(node, parentGroup, menu) {}

    public override void RenderCssItem(HtmlTextWriter output) {
      // These attributes are queued and land on the td opened below.
      output.AddAttribute(HtmlTextWriterAttribute.Class, CssClass);
      if (Width != null) output.AddAttribute(HtmlTextWriterAttribute.Width, Width.ToString());
      if (Height != null) output.AddAttribute(HtmlTextWriterAttribute.Height, Height.ToString());
      if (ClientSideID != null) output.AddAttribute(HtmlTextWriterAttribute.Id, ClientSideID);
      output.RenderBeginTag(HtmlTextWriterTag.Td);
      if (URL != null) {
        output.AddAttribute(HtmlTextWriterAttribute.Href, URL);
        if (URLTarget != null) {
          output.AddAttribute(HtmlTextWriterAttribute.Target, URLTarget);
        }
        output.RenderBeginTag(HtmlTextWriterTag.A);
        // The class is repeated on a font tag inside the link, so the link text also takes the
        // item's class.
        output.AddAttribute(HtmlTextWriterAttribute.Class, CssClass);
        output.RenderBeginTag(HtmlTextWriterTag.Font);
      }
      // The label is written verbatim, so any markup in it passes through as HTML.
      output.Write(Label);
      if (URL != null) {
        // Closes font and then a, before the td is closed.
        output.RenderEndTag();
        output.RenderEndTag();
      }
      output.RenderEndTag();
    }

    public override void RenderImageItem(HtmlTextWriter output) {
      // The markup is built by string concatenation, so attribute values are inserted without
      // encoding.
      string img = "<td";
      if (Width != null) img += " width=\"" + Width.ToString() + "\"";
      if (Height != null) img += " height=\"" + Height.ToString() + "\"";
      if (ClientSideID != null) img += " id=\"" + ClientSideID + "\"";
      img += ">";
      if (URL != null) {
        img += "<a href=\"" + URL + "\"";
        if (URLTarget != null) {
          img += " target=\"" + URLTarget + "\"";
        }
        img += ">";
      }
      // The same Width and Height go on both the cell and the image.
      img += "<img src=\"" + Image + "\" border=\"0\"";
      if (Width != null) img += " width=\"" + Width.ToString() + "\"";
      if (Height != null) img += " height=\"" + Height.ToString() + "\"";
      if (CssClass != null) img += " class=\"" + CssClass + "\"";
      // alt is always written, and is empty when Alt is null.
      img += " alt=\"" + (Alt == null ? "" : Alt) + "\"";
      img += " />";
      if (URL != null) {
        img += "</a>";
      }
      img += "</td>";
      output.Write(img);
    }


    public override void RenderIconItem(HtmlTextWriter output) {
      if (Width != null) output.AddAttribute(HtmlTextWriterAttribute.Width, Width.ToString());
      if (Height != null) output.AddAttribute(HtmlTextWriterAttribute.Height, Height.ToString());
      if (Alt != null) output.AddAttribute(HtmlTextWriterAttribute.Title, Alt);
      output.RenderBeginTag(HtmlTextWriterTag.Td);
      // Class and id go on the inner table rather than the outer cell, because they are queued
      // after the td has already been opened.
      if (CssClass != null) output.AddAttribute(HtmlTextWriterAttribute.Class, CssClass);
      if (ClientSideID != null) output.AddAttribute(HtmlTextWriterAttribute.Id, ClientSideID);
      output.AddAttribute(HtmlTextWriterAttribute.Cellpadding, "0");
      output.AddAttribute(HtmlTextWriterAttribute.Cellspacing, "0");
      output.AddAttribute(HtmlTextWriterAttribute.Border, "0");
      output.AddAttribute(HtmlTextWriterAttribute.Width, "100%");
      output.RenderBeginTag(HtmlTextWriterTag.Table);
      output.RenderBeginTag(HtmlTextWriterTag.Tr);
      if (LeftIcon != null) {
        // The icon cell takes the width of the group's widest left icon, and the img gets a width
        // or height only when the XML node sets one.
        output.Write("<td style=\"padding:0;\" width=\""+ParentGroup.MaxLeftIconWidth+"\"><img src=\"" + LeftIcon + "\" border=\"0\" alt=\"\"");
        if (ItemNode.Attributes["LeftIconWidth"] != null) {
          output.Write(" width=\"" + LeftIconWidth + "\"");
        }
        if (ItemNode.Attributes["LeftIconHeight"] != null) {
          output.Write(" height=\"" + LeftIconHeight + "\"");
        }
        output.Write(" /></td>");
      }
      else if (ParentGroup.MaxLeftIconWidth != 0) {
        output.Write("<td style=\"padding:0;\" width=\""+ParentGroup.MaxLeftIconWidth+"\"></td>");
      }
      // Both branches write their own td inside the inner row.
      if (Image != null) {
        RenderImageItem(output);
      }
      else {
        RenderCssItem(output);
      }
      if (RightIcon != null) {
        output.Write("<td style=\"padding:0;\" width=\""+ParentGroup.MaxRightIconWidth+"\"><img src=\"" + RightIcon + "\" border=\"0\" alt=\"\"");
        if (ItemNode.Attributes["RightIconWidth"] != null) {
          output.Write(" width=\"" + RightIconWidth + "\"");
        }
        if (ItemNode.Attributes["RightIconHeight"] != null) {
          output.Write(" height=\"" + RightIconHeight + "\"");
        }
        output.Write(" /></td>");
      }
      else if (ParentGroup.MaxRightIconWidth != 0) {
        output.Write("<td align=\"right\" style=\"padding:0;\" width=\""+ParentGroup.MaxRightIconWidth+"\"></td>");
      }
      
      // Closes tr, then table, then the outer td.
      output.RenderEndTag();
      output.RenderEndTag();
      output.RenderEndTag();
    }
  }
}
