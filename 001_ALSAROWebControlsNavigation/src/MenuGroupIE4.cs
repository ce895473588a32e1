/*
 * Renders a menu group as a table in the same way as the default group renderer, and adds
 * client-side mouse handlers that call the aspnm_ script functions. RenderStart queues all table
 * attributes, including onmouseover and onmouseout, before it opens the table, and RenderEnd
 * closes it. RenderHorizontal and RenderVertical wrap item rendering between these two calls,
 * building each item as a MenuItemIE4. Group handlers are attached only when Menu.Enabled is true,
 * and each one is guarded by document.readyState so it does nothing before the page has finished
 * loading.
 */
namespace ALSARO.WebControls.Navigation {
  using System.Xml;
  using System.Web.UI;

  internal class MenuGroupIE4 : MenuGroupRenderBase {
    public MenuGroupIE4(XmlElement node, ASPnetMenu menu) : base(node, menu) {}

    ///<Summary>Render menu HTML (horizontal)</Summary>
    public override void RenderHorizontal(HtmlTextWriter output) {
      RenderStart(output);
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
        if (CssClass != null) output.AddAttribute(HtmlTextWriterAttribute.Class, CssClass);
      }
      output.AddAttribute(HtmlTextWriterAttribute.Cellspacing, ItemSpacing.ToString());
      if (ClientSideID != null) output.AddAttribute(HtmlTextWriterAttribute.Id, ClientSideID);
      // Non-start groups start hidden and are positioned absolutely at 0,0.
      if (!IsStartGroup()) {
        output.AddAttribute(HtmlTextWriterAttribute.Style, 
          "position:absolute;visibility:hidden;z-index:999;left:0px;top:0px;");
      }
      if (IsStartGroup()) {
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
      // A nested group's mouseout passes its own id, the ClientSideID attribute of its parent XML
      // node and of that node's parent, the expand delay and the collapse effect. For example, ids
      // g2, i5 and g1 with a delay of 200 give aspnm_groupMsOut('g2', 'i5', 'g1', 200, null). Both
      // ancestor nodes must carry a ClientSideID attribute, or reading .Value throws a
      // NullReferenceException.
      if (!IsStartGroup()) {
        string mouseover;
        mouseover = "aspnm_groupMsOver('" + ClientSideID + "')";
        string mouseout = "if (document.readyState == 'complete') aspnm_groupMsOut('" + ClientSideID + "', '";
        mouseout += GroupNode.ParentNode.Attributes["ClientSideID"].Value + "', '";
        mouseout += GroupNode.ParentNode.ParentNode.Attributes["ClientSideID"].Value + "', ";
        mouseout += Menu.ExpandDelay + ", ";
        mouseout += getCollapseEffect() + ");";
        if (Menu.Enabled) {
          output.AddAttribute("onmouseover", mouseover);
          output.AddAttribute("onmouseout", mouseout);
        }
      }
      else {
        // The start group has no ancestors to pass, so it sends null for both of them and leaves
        // out the effect argument.
        string mouseout = "if (document.readyState == 'complete') aspnm_groupMsOut('" + ClientSideID + "', null, null, ";
        mouseout += Menu.ExpandDelay + ");";
        if (Menu.Enabled) {
          output.AddAttribute("onmouseout", mouseout);
        }
      }
      // Both kinds of group get z-index 999 as an inline style, in addition to any class.
      output.AddStyleAttribute(HtmlTextWriterStyle.ZIndex, "999");
      output.RenderBeginTag(HtmlTextWriterTag.Table);
    }

    /// <summary>
    /// The literal text null is spliced into the script as the effect argument.
    /// </summary>
    protected string getCollapseEffect() {
      return "null";
    }

    public override void RenderEnd(HtmlTextWriter output) {
      output.RenderEndTag();
    }


    ///<Summary>Render the menu item</Summary>
    public override void RenderItem(HtmlTextWriter output, XmlNode itemNode) {
      MenuItemIE4 menuItem = new MenuItemIE4((XmlElement)itemNode, this, Menu);
      if (menuItem.IsVisible) {
        menuItem.Render(output);
      }
    }
  }
}
