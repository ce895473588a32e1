/*
 * Renders a single menu item as a table cell wired with client-side handlers for hover, press,
 * drag and sub-group expansion. RenderCssItem writes a text cell, RenderIconItem writes a nested
 * table with left and right icon cells around a text or image cell, and RenderImageItem writes an
 * image cell. Each method builds calls to aspnm_updateCell that swap classes and image sources on
 * over, out, down and up. Each then appends the scripts from generateSubGroupExpand and
 * generateSubGroupCollapse, which call aspnm_itemMsOver and aspnm_itemMsOut when the item owns a
 * child group. Icon and image rendering increment the shared Menu.PictureCount to give each
 * picture its own element id, and grip items set Menu.IsMovable while they render.
 */
namespace ALSARO.WebControls.Navigation {
  using System.Xml;
  using System.Web.UI;
  using System;
  using System.Text;

  internal class MenuItemIE4 : MenuItemRenderBase {
    public MenuItemIE4(XmlElement node, MenuGroup parentGroup, ASPnetMenu menu) : base(node, parentGroup, menu) {}

    public override void RenderCssItem(HtmlTextWriter output) {
      // Queued attributes go on the td opened further down, once every handler has been added.
      output.AddAttribute(HtmlTextWriterAttribute.Class, CssClass);
      if (Alt != null) output.AddAttribute(HtmlTextWriterAttribute.Title, Alt);
      String onmouseover = "";
      String onmouseout = "";
      String onmousedown = "";
      String onmouseup = "";
      String onclick = "";
      // Hover handlers exist only when a hover class or a child-expanded class is set. Throughout
      // this class, aspnm_updateCell takes positional arguments: state, cell id, class, left icon
      // id and source, right icon id and source, image id and source. For 'out' it then takes the
      // child-expanded class, left icon, right icon and image. Slots that do not apply are passed
      // as null.
      if (CssClassOver != null || ChildExpandedCssClass != null) {
        StringBuilder mouseover = new StringBuilder();
        mouseover.Append("if (document.readyState == 'complete') aspnm_updateCell('over', ");
        mouseover.Append(Util.JavaScriptLiteral(ClientSideID) + ", ");
        mouseover.Append(Util.JavaScriptLiteral(CssClassOver) + ");");
        onmouseover += Util.StripTrailingNullParameters(mouseover.ToString());
        
        
        StringBuilder mouseout = new StringBuilder();
        mouseout.Append("if (document.readyState == 'complete') aspnm_updateCell('out', ");
        mouseout.Append(Util.JavaScriptLiteral(ClientSideID) + ", ");
        mouseout.Append(Util.JavaScriptLiteral(CssClass) + ", ");
        // The six nulls skip the icon and image slots, so the expanded class lands in the tenth
        // argument.
        mouseout.Append("null, null, null, null, null, null, ");
        // On mouseout the cell keeps the child-expanded class when one is set, and falls back to
        // the over class otherwise.
        mouseout.Append(Util.JavaScriptLiteral((ChildExpandedCssClass != null ? ChildExpandedCssClass : CssClassOver)) + ");");
        onmouseout += Util.StripTrailingNullParameters(mouseout.ToString());
      }
      // The expand and collapse scripts are appended after the class swap, so a single handler
      // does both.
      onmouseover += generateSubGroupExpand();
      onmouseout += generateSubGroupCollapse();
      
      // A grip item shows a move cursor and starts dragging the whole menu on press; rendering it
      // also sets Menu.IsMovable as a side effect.
      if (ItemType == "grip") {
        onmouseover += "this.style.cursor='move';";
        onmousedown += "aspnm_startDragging('" + Menu.ClientID + "');";
        onmouseup += "aspnm_stopDragging();";
        Menu.IsMovable = true;
      }
      // On release the cell returns to the over class, not the normal class, because the pointer
      // is still on it.
      if (CssClassDown != null) {
        StringBuilder mousedown = new StringBuilder();
        mousedown.Append("if (document.readyState == 'complete') aspnm_updateCell('down', ");
        mousedown.Append(Util.JavaScriptLiteral(ClientSideID) + ", ");
        mousedown.Append(Util.JavaScriptLiteral(CssClassDown) + ");");
        onmousedown += Util.StripTrailingNullParameters(mousedown.ToString());
        StringBuilder mouseup = new StringBuilder();
        mouseup.Append("if (document.readyState == 'complete') aspnm_updateCell('up', ");
        mouseup.Append(Util.JavaScriptLiteral(ClientSideID) + ", ");
        mouseup.Append(Util.JavaScriptLiteral(CssClassOver) + ");");
        onmouseup += Util.StripTrailingNullParameters(mouseup.ToString());
      }
      onclick = generateClickCommand();
      // Every item cell cancels the default mousemove and double-click actions.
      output.AddAttribute("onmousemove", "return false;");
      output.AddAttribute("ondblclick", "return false;");
      
      // Empty handlers are left out of the markup.
      if (onmouseover != "") {
        output.AddAttribute("onmouseover", onmouseover);
      }
      if (onmouseout != "") {
        output.AddAttribute("onmouseout", onmouseout);
      }
      if (onmousedown != "") {
        output.AddAttribute("onmousedown", onmousedown);
      }
      if (onmouseup != "") {
        output.AddAttribute("onmouseup", onmouseup);
      }
      if (onclick != "") {
        output.AddAttribute(HtmlTextWriterAttribute.Onclick, onclick);
      }

      if (Width != null) output.AddAttribute(HtmlTextWriterAttribute.Width, Width.ToString());
      if (Height != null) output.AddAttribute(HtmlTextWriterAttribute.Height, Height.ToString());
      if (ClientSideID != null) output.AddAttribute(HtmlTextWriterAttribute.Id, ClientSideID);
      if (TextAlign != null) output.AddAttribute(HtmlTextWriterAttribute.Align, TextAlign);
      output.RenderBeginTag("td");
      // NoWrap wraps the label in nobr so it stays on one line.
      if (NoWrap) {
        output.Write("<nobr>" + Label + "</nobr>");
      }
      else {
        output.Write(Label);
      }
    
      output.RenderEndTag();
    }

    public override void RenderIconItem(HtmlTextWriter output) {
      // Size and tooltip are queued for the outer td opened next.
      if (Width != null) output.AddAttribute(HtmlTextWriterAttribute.Width, Width.ToString());
      if (Height != null) output.AddAttribute(HtmlTextWriterAttribute.Height, Height.ToString());
      if (Alt != null) output.AddAttribute(HtmlTextWriterAttribute.Title, Alt);
      output.RenderBeginTag(HtmlTextWriterTag.Td);
      // From here until the table is opened, every queued attribute goes onto the inner table,
      // including class, id and all handlers.
      if (CssClass != null) output.AddAttribute(HtmlTextWriterAttribute.Class, CssClass);
      output.AddAttribute(HtmlTextWriterAttribute.Id, ClientSideID);
      output.AddAttribute(HtmlTextWriterAttribute.Cellpadding, "0");
      output.AddAttribute(HtmlTextWriterAttribute.Cellspacing, "0");
      output.AddAttribute(HtmlTextWriterAttribute.Border, "0");
      output.AddAttribute(HtmlTextWriterAttribute.Width, "100%");

      // Each icon present takes the next PictureCount value. For example, ClientID Menu1 with the
      // counter at 3 and both icons present gives Menu1_icon_4 on the left and Menu1_icon_5 on the
      // right.
      string leftIconClientSideID = null;
      if (LeftIcon != null) {
        Menu.PictureCount++;
        leftIconClientSideID = Menu.ClientID + "_icon_" + Menu.PictureCount.ToString();
      }

      string rightIconClientSideID = null;
      if (RightIcon != null) {
        Menu.PictureCount++;
        rightIconClientSideID = Menu.ClientID + "_icon_" + Menu.PictureCount.ToString();
      }

      
      String onmouseover = "";
      String onmouseout = "";
      // Hover handlers are built when any over or child-expanded class or icon is set.
      if (CssClassOver != null || LeftIconOver != null || RightIconOver != null || ChildExpandedCssClass != null || ChildExpandedLeftIcon != null || ChildExpandedRightIcon != null) {
        StringBuilder mouseover = new StringBuilder();
        mouseover.Append("if (document.readyState == 'complete') aspnm_updateCell('over', ");
        mouseover.Append(Util.JavaScriptLiteral(ClientSideID) + ", ");
        mouseover.Append(Util.JavaScriptLiteral(CssClassOver) + ", ");
        mouseover.Append(Util.JavaScriptLiteral(leftIconClientSideID) + ", ");
        mouseover.Append(Util.JavaScriptLiteral(LeftIconOver) + ", ");
        mouseover.Append(Util.JavaScriptLiteral(rightIconClientSideID) + ", ");
        mouseover.Append(Util.JavaScriptLiteral(RightIconOver) + ");");
        onmouseover += Util.StripTrailingNullParameters(mouseover.ToString());

        StringBuilder mouseout = new StringBuilder();
        mouseout.Append("if (document.readyState == 'complete') aspnm_updateCell('out', ");
        mouseout.Append(Util.JavaScriptLiteral(ClientSideID) + ", ");
        mouseout.Append(Util.JavaScriptLiteral(CssClass) + ", ");
        mouseout.Append(Util.JavaScriptLiteral(leftIconClientSideID) + ", ");
        // Mouseout restores the normal class and the normal icon sources.
        mouseout.Append(Util.JavaScriptLiteral(LeftIcon) + ", ");
        mouseout.Append(Util.JavaScriptLiteral(rightIconClientSideID) + ", ");
        mouseout.Append(Util.JavaScriptLiteral(RightIcon) + ", ");
        // These two nulls fill the image id and source slots, and the final null fills the
        // expanded image slot.
        mouseout.Append("null, null, ");
        mouseout.Append(Util.JavaScriptLiteral((ChildExpandedCssClass != null ? ChildExpandedCssClass : CssClassOver)) + ", ");
        mouseout.Append(Util.JavaScriptLiteral((ChildExpandedLeftIcon != null ? ChildExpandedLeftIcon : LeftIconOver)) + ", ");
        mouseout.Append(Util.JavaScriptLiteral((ChildExpandedRightIcon != null ? ChildExpandedRightIcon : RightIconOver)) + ", ");
        mouseout.Append("null);");

        onmouseout += Util.StripTrailingNullParameters(mouseout.ToString());
      }
      onmouseover += generateSubGroupExpand();
      onmouseout += generateSubGroupCollapse();

      String onmousedown = "";
      String onmouseup = "";
      // Press handlers are built when any down class or icon is set, and release restores the over
      // variants.
      if (CssClassDown != null || LeftIconDown != null || RightIconDown != null) {
        StringBuilder mousedown = new StringBuilder();
        mousedown.Append("if (document.readyState == 'complete') aspnm_updateCell('down', ");
        mousedown.Append(Util.JavaScriptLiteral(ClientSideID) + ", ");
        mousedown.Append(Util.JavaScriptLiteral(CssClassDown) + ", ");
        mousedown.Append(Util.JavaScriptLiteral(leftIconClientSideID) + ", ");
        mousedown.Append(Util.JavaScriptLiteral(LeftIconDown) + ", ");
        mousedown.Append(Util.JavaScriptLiteral(rightIconClientSideID) + ", ");
        mousedown.Append(Util.JavaScriptLiteral(RightIconDown) + ");");
        onmousedown += Util.StripTrailingNullParameters(mousedown.ToString());

        StringBuilder mouseup = new StringBuilder();
        mouseup.Append("if (document.readyState == 'complete') aspnm_updateCell('up', ");
        mouseup.Append(Util.JavaScriptLiteral(ClientSideID) + ", ");
        mouseup.Append(Util.JavaScriptLiteral(CssClassOver) + ", ");
        mouseup.Append(Util.JavaScriptLiteral(leftIconClientSideID) + ", ");
        mouseup.Append(Util.JavaScriptLiteral(LeftIconOver) + ", ");
        mouseup.Append(Util.JavaScriptLiteral(rightIconClientSideID) + ", ");
        mouseup.Append(Util.JavaScriptLiteral(RightIconOver) + ");");
        onmouseup += Util.StripTrailingNullParameters(mouseup.ToString());
      }
     
      
      // For a grip item, the drag calls are appended after any press and release swaps.
      if (ItemType == "grip") {
        onmouseover += "this.style.cursor='move';";
        onmousedown += "aspnm_startDragging('" + Menu.ClientID + "');";
        onmouseup += "aspnm_stopDragging();";
        Menu.IsMovable = true;
      }

      // onmouseout is written only alongside onmouseover. Every source of mouseout text here (the
      // hover block and the collapse script) comes with matching mouseover text under the same
      // conditions, so this pairing drops nothing.
      if (onmouseover != "") {
        output.AddAttribute("onmouseover", onmouseover);
        output.AddAttribute("onmouseout", onmouseout);
      }
      // Press and release scripts are always produced together, so they are written as a pair.
      if (onmousedown != "") {
        output.AddAttribute("onmousedown", onmousedown);
        output.AddAttribute("onmouseup", onmouseup);
      }
      output.AddAttribute("onmousemove", "return false;");
      output.AddAttribute("ondblclick", "return false;");

      string onclick = generateClickCommand();
      if (onclick != "") {
        output.AddAttribute(HtmlTextWriterAttribute.Onclick, onclick);
      }
      
      // Opening the table applies every attribute queued above.
      output.RenderBeginTag(HtmlTextWriterTag.Table);
      output.RenderBeginTag(HtmlTextWriterTag.Tr);
      if (LeftIcon != null) {
        // The icon img carries the id generated above, so aspnm_updateCell can find it and swap
        // its source.
        output.Write("<td style=\"padding:0;\" width=\"" + ParentGroup.MaxLeftIconWidth + "\"><img id=\"" + leftIconClientSideID + "\" src=\"" + LeftIcon + "\" border=\"0\" alt=\"\"");
        if (ItemNode.Attributes["LeftIconWidth"] != null) {
          output.Write(" width=\"" + LeftIconWidth + "\"");
        }
        if (ItemNode.Attributes["LeftIconHeight"] != null) {
          output.Write(" height=\"" + LeftIconHeight + "\"");
        }

        output.Write(" /></td>");
      }
      else if (ParentGroup.MaxLeftIconWidth != 0) {
        output.Write("<td style=\"padding:0;\" width=\"" + ParentGroup.MaxLeftIconWidth + "\"></td>");
      }
      if (Image != null) {
        RenderImageItem(output);
      }
      else {
        // The text cell is written directly, with no class or handlers, because those sit on the
        // inner table.
        output.Write("<td");
        if (TextAlign != null) {
          output.Write(" align=\"" + TextAlign + "\"");
        }
        if (NoWrap) {
          output.Write("><nobr>" + Label + "</nobr></td>");
        }
        else {
          output.Write(">" + Label + "</td>");
        }
      }
      if (RightIcon != null) {
        // The right icon cell is right-aligned and sized to the group's widest right icon.
        output.Write("<td align=\"right\" style=\"padding:0;\" width=\"" + ParentGroup.MaxRightIconWidth + "\"><img id=\"" + rightIconClientSideID + "\" src=\"" + RightIcon + "\" border=\"0\" alt=\"\"");
        if (ItemNode.Attributes["RightIconWidth"] != null) {
          output.Write(" width=\"" + RightIconWidth + "\"");
        }
        if (ItemNode.Attributes["RightIconHeight"] != null) {
          output.Write(" height=\"" + RightIconHeight + "\"");
        }
        output.Write(" /></td>");
      }
      else if (ParentGroup.MaxRightIconWidth != 0) {
        output.Write("<td align=\"right\" style=\"padding:0;\" width=\"" + ParentGroup.MaxRightIconWidth + "\"></td>");
      }
      
      // Closes tr, then the inner table, then the outer td.
      output.RenderEndTag();
      output.RenderEndTag();
      output.RenderEndTag();
    }

    public override void RenderImageItem(HtmlTextWriter output) {
      // The cell markup is built as a string, with the handlers written into double-quoted
      // attributes.
      string img = "<td";
      if (Width != null) img += " width=\"" + Width.ToString() + "\"";
      if (Height != null) img += " height=\"" + Height.ToString() + "\"";
      if (ClientSideID != null) img += " id=\"" + ClientSideID + "\"";
      // Every image item takes a PictureCount value for its img id; for example, Menu1_image_6
      // when the counter was at 5.
      Menu.PictureCount++;
      string imgClientSideID = Menu.ClientID + "_image_" + Menu.PictureCount.ToString();
      
      string onmouseover = "";
      string onmouseout = "";
      if (ImageOver != null || ChildExpandedImage != null) {
        StringBuilder mouseover = new StringBuilder();
        mouseover.Append("if (document.readyState == 'complete') aspnm_updateCell('over', ");
        mouseover.Append(Util.JavaScriptLiteral(ClientSideID) + ", ");
        // The class slot and the four icon slots are null, so the image id and source fall in the
        // eighth and ninth arguments.
        mouseover.Append("null, ");
        mouseover.Append("null, null, null, null, ");
        mouseover.Append(Util.JavaScriptLiteral(imgClientSideID) + ", ");
        mouseover.Append(Util.JavaScriptLiteral(ImageOver) + ");");
        onmouseover += Util.StripTrailingNullParameters(mouseover.ToString());

        StringBuilder mouseout = new StringBuilder();
        mouseout.Append("if (document.readyState == 'complete') aspnm_updateCell('out', ");
        mouseout.Append(Util.JavaScriptLiteral(ClientSideID) + ", ");
        mouseout.Append("null, ");
        mouseout.Append("null, null, null, null, ");
        mouseout.Append(Util.JavaScriptLiteral(imgClientSideID) + ", ");
        mouseout.Append(Util.JavaScriptLiteral(Image) + ", ");
        mouseout.Append("null, null, null, ");
        // The expanded image goes in the thirteenth argument, after three null slots for the
        // expanded class and icons.
        mouseout.Append(Util.JavaScriptLiteral((ChildExpandedImage != null ? ChildExpandedImage : ImageOver)) + ");");
        
        onmouseout += Util.StripTrailingNullParameters(mouseout.ToString());
      }
      onmouseover += generateSubGroupExpand();
      onmouseout += generateSubGroupCollapse();

      string onmousedown = "";
      string onmouseup = "";
      if (ImageDown != null) {
        StringBuilder mousedown = new StringBuilder();
        mousedown.Append("if (document.readyState == 'complete') aspnm_updateCell('down', ");
        mousedown.Append(Util.JavaScriptLiteral(ClientSideID) + ", ");
        mousedown.Append("null, ");
        mousedown.Append("null, null, null, null, ");
        mousedown.Append(Util.JavaScriptLiteral(imgClientSideID) + ", ");
        mousedown.Append(Util.JavaScriptLiteral(ImageDown) + ");");
        onmousedown += Util.StripTrailingNullParameters(mousedown.ToString());

        StringBuilder mouseup = new StringBuilder();
        mouseup.Append("if (document.readyState == 'complete') aspnm_updateCell('up', ");
        mouseup.Append(Util.JavaScriptLiteral(ClientSideID) + ", ");
        mouseup.Append("null, ");
        mouseup.Append("null, null, null, null, ");
        mouseup.Append(Util.JavaScriptLiteral(imgClientSideID) + ", ");
        mouseup.Append(Util.JavaScriptLiteral(ImageOver) + ");");
        onmouseup += Util.StripTrailingNullParameters(mouseup.ToString());
      }

        
      // For a grip item, the drag calls replace the press and release image swaps instead of
      // adding to them.
      if (ItemType == "grip") {
        onmouseover += "this.style.cursor='move';";
        onmousedown = "aspnm_startDragging('" + Menu.ClientID + "');";
        onmouseup = "aspnm_stopDragging();";
        Menu.IsMovable = true;
      }

      if (onmouseover != "") {
        img += " onmouseover=\"" + onmouseover + "\"";
        img += " onmouseout=\"" + onmouseout + "\"";
      }

      if (onmousedown != "") {
        img += " onmousedown=\"" + onmousedown + "\"";
        img += " onmouseup=\"" + onmouseup + "\"";
      }
      img += " onmousemove=\"return false;\"";
      img += " ondblclick=\"return false;\"";
      
      img += ">";
      // A click command is attached as a javascript: link around the image, not as an onclick
      // attribute.
      string onclick = generateClickCommand();
      if (onclick != "") {
        img += "<a href=\"javascript:" + onclick + "\">";
      }
      img += "<img src=\"" + Image + "\" border=\"0\"";
      img += " id=\"" + imgClientSideID + "\"";
      
      
      if (Width != null) img += " width=\"" + Width.ToString() + "\"";
      if (Height != null) img += " height=\"" + Height.ToString() + "\"";
      if (CssClass != null) img += " class=\"" + CssClass + "\"";
      img += " alt=\"" + (Alt == null ? "" : Alt) + "\"";
      img += " />";
      if (onclick != "") {
        img += "</a>";
      }
      img += "</td>";
      output.Write(img);
    }

    /// <summary>
    /// Returns an empty string unless the menu is enabled, the rendering level is not zero, and
    /// Util.ItemNodeHasSubgroup reports a child group for this item.
    /// </summary>
    protected string generateSubGroupExpand() {
      string tmpjs = "";
      // generate expanding subgroup webcode
      if (Menu.Enabled) {
        if (Menu.CurrentRenderingLevel != 0 && Util.ItemNodeHasSubgroup(ItemNode)) {
          string expandDirection;
          // FreeStyle menus take ExpandDirection from the child group, lower-cased. Default-style
          // items that sit directly in the start group open belowleft. Every other case, including
          // a FreeStyle menu without the attribute, opens rightdown.
          if (Util.FindChildGroupNode(ItemNode).Attributes["ExpandDirection"] != null && Menu.MenuStyle == ASPnetMenuStyle.FreeStyle) {
            expandDirection = Util.FindChildGroupNode(ItemNode).Attributes["ExpandDirection"].Value.ToLower();
          }
          else if(ItemNode.ParentNode == Menu.StartGroupNode && Menu.MenuStyle == ASPnetMenuStyle.Default) {
            expandDirection = "belowleft";
          }
          else {
            expandDirection = "rightdown";
          }
          // Offsets default to 0 and are inserted unquoted, so an attribute value is spliced into
          // the script exactly as written.
          string expandOffsetX = "0";
          string expandOffsetY = "0";
          if (Util.FindChildGroupNode(ItemNode).Attributes["ExpandOffsetX"] != null) {
            expandOffsetX = Util.FindChildGroupNode(ItemNode).Attributes["ExpandOffsetX"].Value;
          }
          if (Util.FindChildGroupNode(ItemNode).Attributes["ExpandOffsetY"] != null) {
            expandOffsetY = Util.FindChildGroupNode(ItemNode).Attributes["ExpandOffsetY"].Value;
          }
          string expandEffect = getExpandEffect();
          // For example, item i3 with child group g4, direction rightdown, offsets 0 and 0 and a
          // delay of 300 yields aspnm_itemMsOver('i3', 'g4', 'rightdown', 0, 0, 300, ...),
          // followed by the getExpandEffect result. The child group node must carry a ClientSideID
          // attribute.
          tmpjs += "if (document.readyState == 'complete') aspnm_itemMsOver('" + ClientSideID + "', '";
          tmpjs += Util.FindChildGroupNode(ItemNode).Attributes["ClientSideID"].Value + "', '";
          tmpjs += expandDirection + "', ";
          tmpjs += expandOffsetX + ", ";
          tmpjs += expandOffsetY + ", ";
          tmpjs += Menu.ExpandDelay + ", ";
          tmpjs += expandEffect + ");";
        }
      }
      return tmpjs;
    }

    protected string generateSubGroupCollapse() {
      string tmpjs = "";
      if (Menu.Enabled) {
        // Uses the same conditions as generateSubGroupExpand, so an item gets both scripts or
        // neither; it passes the parent group's id as the group to collapse.
        if (Menu.CurrentRenderingLevel != 0 && Util.ItemNodeHasSubgroup(ItemNode)) {
          tmpjs = "if (document.readyState == 'complete') aspnm_itemMsOut('" + ClientSideID + "', '";
          tmpjs += ParentGroup.ClientSideID + "', '"; // this is the collapse group
          tmpjs += Util.FindChildGroupNode(ItemNode).Attributes["ClientSideID"].Value + "', ";
          tmpjs += Menu.ExpandDelay + ", ";
          tmpjs += getCollapseEffect() + ");";
        }
      }
      return tmpjs;
    }
  }
}
