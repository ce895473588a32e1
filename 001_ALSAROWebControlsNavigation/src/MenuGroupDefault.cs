/*
 * Writes one menu group as an HTML table through an HtmlTextWriter, using a single row of items
 * for horizontal layout or one row per child node for vertical layout. Both layouts call
 * RenderStart to queue the table attributes and open the table, then RenderItem for each menu-item
 * child, then RenderEnd to close the table. The calls must stay in that order because the writer
 * closes tags in the reverse order they were opened. Each item is handed to a MenuItemDefault and
 * rendered only when it is visible.
 */
namespace ALSARO.WebControls.Navigation {
  using System.Xml;
  using System.Web.UI;

  internal class MenuGroupDefault : MenuGroupRenderBase {
    public MenuGroupDefault(XmlElement node, ASPnetMenu menu) : base(node, menu) {}

    ///<Summary>Render menu HTML (horizontal)</Summary>
    public override void RenderHorizontal(HtmlTextWriter output) {
      RenderStart(output);
      // All items share this one row, so they sit side by side.
      output.RenderBeginTag(HtmlTextWriterTag.Tr);
      for (int i=0; i < GroupNode.ChildNodes.Count; i++) {
        if (Util.IsNodeMenuItem(GroupNode.ChildNodes[i])) {
          RenderItem(output, GroupNode.ChildNodes[i]);
        }
      }
      output.RenderEndTag();
      RenderEnd(output);
    }

    public override void RenderVertical(HtmlTextWriter output) {
      RenderStart(output);
      for (int i=0; i < GroupNode.ChildNodes.Count; i++) {
        // A row is opened and closed for every child node, whether or not Util.IsNodeMenuItem
        // accepts it.
        output.RenderBeginTag(HtmlTextWriterTag.Tr);
        if (Util.IsNodeMenuItem(GroupNode.ChildNodes[i])) {
          RenderItem(output, GroupNode.ChildNodes[i]);
        }
        output.RenderEndTag();
      }
      RenderEnd(output);
    }

    public override void RenderStart(HtmlTextWriter output) {
      if (useDefaultStyle()) {
        output.AddAttribute(HtmlTextWriterAttribute.Class, "aspnmG");
      }
      else {
        if (CssClass != null) {
          output.AddAttribute(HtmlTextWriterAttribute.Class, CssClass);
        }
      }
      output.AddAttribute(HtmlTextWriterAttribute.Cellspacing, ItemSpacing.ToString());
      if (ClientSideID != null) {
        output.AddAttribute(HtmlTextWriterAttribute.Id, ClientSideID);
      }
      // Groups other than the start group are positioned absolutely at 0,0 and start hidden.
      if (!IsStartGroup()) {
        output.AddAttribute(HtmlTextWriterAttribute.Style, 
          "position:absolute;visibility:hidden;z-index:999;left:0px;top:0px;");
      }
      if (IsStartGroup()) {
        // A start group inside a menu with an explicit width stretches to 100% and ignores its own
        // Width; for example, Menu.Width of 600px still gives width="100%" here.
        if (!Menu.Width.IsEmpty) {
          output.AddAttribute(HtmlTextWriterAttribute.Width, "100%");
        }
        else {
          if (Width != null) {
            output.AddAttribute(HtmlTextWriterAttribute.Width, Width.ToString());
          }
        }
      }
      else {
        if (Width != null) {
          output.AddAttribute(HtmlTextWriterAttribute.Width, Width.ToString());
        }
      }
      if (IsStartGroup()) {
        if (!Menu.Height.IsEmpty) {
          output.AddAttribute(HtmlTextWriterAttribute.Height, "100%");
        }
        else {
          if (Height != null) {
            output.AddAttribute(HtmlTextWriterAttribute.Height, Height.ToString());
          }
        }
      }
      else {
        if (Height != null) {
          output.AddAttribute(HtmlTextWriterAttribute.Height, Height.ToString());
        }
      }

      output.AddAttribute(HtmlTextWriterAttribute.Cellpadding, "0");
      output.AddAttribute(HtmlTextWriterAttribute.Border, "0");
      // Every attribute queued above lands on this table tag, and the table stays open until
      // RenderEnd closes it.
      output.RenderBeginTag(HtmlTextWriterTag.Table);
    }

    public override void RenderEnd(HtmlTextWriter output) {
      output.RenderEndTag();
    }


    ///<Summary>Render the menu item</Summary>
    public override void RenderItem(HtmlTextWriter output, XmlNode itemNode) {
      MenuItemDefault menuItem = new MenuItemDefault((XmlElement)itemNode, this, Menu);
      // An item that is not visible produces no markup at all.
      if (menuItem.IsVisible) {
        menuItem.Render(output);
      }
    }
  }
}
