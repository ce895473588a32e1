/*
 * Wraps one XML element of a menu's data as a group of menu items, reading and writing its display
 * settings directly as attributes on that element so every change lands in the shared XML. Getters
 * return the element's own attribute when present and otherwise a fixed default or a default taken
 * from the owning menu. Setters given null remove the attribute so that fallback applies again.
 * The constructor records the element and menu, resolves the parent item by walking up the XML,
 * copies the client-side ID and measures the widest left and right icon among the direct item
 * children. Items are exposed through a fresh collection over the same element on each access.
 */
using System;
using System.Xml;

namespace ALSARO.WebControls.Navigation
{
    public class MenuGroup
    {
        /// <summary>
        /// Widest LeftIconWidth among the direct item children, set once by the constructor and not
        /// recomputed if items change later; 0 when no child has the attribute.
        /// </summary>
        internal int MaxLeftIconWidth = 0;
        /// <summary>
        /// Right-hand counterpart of MaxLeftIconWidth, filled in the same constructor pass.
        /// </summary>
        internal int MaxRightIconWidth = 0;

        /// <summary>
        /// Resolution order is the group's own attribute, then the menu-wide default, then null;
        /// assigning null removes the attribute, so later reads fall back to the menu default
        /// rather than returning null.
        /// </summary>
        public string ChildSelectedCssClass
        {
            get
            {
                if (GroupNode.Attributes["ChildSelectedCssClass"] != null)
                {
                    return GroupNode.Attributes["ChildSelectedCssClass"].Value;
                }
                else if (Menu.DefaultGroupChildSelectedCssClass != null)
                {
                    return Menu.DefaultGroupChildSelectedCssClass;
                }
                else
                {
                    return null;
                }
            }
            set
            {
                if (value == null)
                {
                    GroupNode.RemoveAttribute("ChildSelectedCssClass");
                }
                else
                {
                    GroupNode.SetAttribute("ChildSelectedCssClass", value);
                }
            }
        }

        /// <summary>
        /// Follows the same attribute-then-menu-default lookup as ChildSelectedCssClass.
        /// </summary>
        public virtual string CssClass
        {
            get
            {
                if (GroupNode.Attributes["CssClass"] != null)
                {
                    return GroupNode.Attributes["CssClass"].Value;
                }
                else if (Menu.DefaultGroupCssClass != null)
                {
                    return Menu.DefaultGroupCssClass;
                }
                else
                {
                    return null;
                }
            }
            set
            {
                if (value == null)
                {
                    GroupNode.RemoveAttribute("CssClass");
                }
                else
                {
                    GroupNode.SetAttribute("CssClass", value);
                }
            }
        }

        /// <summary>
        /// Read back lowercased while the setter stores the value as given, so setting "Right"
        /// reads back as "right"; null when unset, with no menu-level default.
        /// </summary>
        public string ExpandDirection
        {
            get
            {
                if (GroupNode.Attributes["ExpandDirection"] != null)
                {
                    return GroupNode.Attributes["ExpandDirection"].Value.ToLower();
                }
                else
                {
                    return null;
                }
            }
            set
            {
                if (value == null)
                {
                    GroupNode.RemoveAttribute("ExpandDirection");
                }
                else
                {
                    GroupNode.SetAttribute("ExpandDirection", value);
                }
            }
        }

        /// <summary>
        /// Lowercased on read like ExpandDirection; an absent attribute reads as "none".
        /// </summary>
        public string ExpandEffect
        {
            get
            {
                if (GroupNode.Attributes["ExpandEffect"] != null)
                {
                    return GroupNode.Attributes["ExpandEffect"].Value.ToLower();
                }
                else
                {
                    return "none";
                }
            }
            set
            {
                if (value == null)
                {
                    GroupNode.RemoveAttribute("ExpandEffect");
                }
                else
                {
                    GroupNode.SetAttribute("ExpandEffect", value);
                }
            }
        }

        /// <summary>
        /// Int32.Parse throws FormatException if the stored text is not an integer. The setter
        /// always writes the attribute, so once set it cannot be cleared back to the implicit 0
        /// through this property.
        /// </summary>
        public int ExpandOffsetX
        {
            get
            {
                if (GroupNode.Attributes["ExpandOffsetX"] != null)
                {
                    return Int32.Parse(GroupNode.Attributes["ExpandOffsetX"].Value);
                }
                else
                {
                    return 0;
                }
            }
            set
            {
                GroupNode.SetAttribute("ExpandOffsetX", value.ToString());
            }
        }

        /// <summary>
        /// Parsed and stored the same way as ExpandOffsetX.
        /// </summary>
        public int ExpandOffsetY
        {
            get
            {
                if (GroupNode.Attributes["ExpandOffsetY"] != null)
                {
                    return Int32.Parse(GroupNode.Attributes["ExpandOffsetY"].Value);
                }
                else
                {
                    return 0;
                }
            }
            set
            {
                GroupNode.SetAttribute("ExpandOffsetY", value.ToString());
            }
        }

        public string Height
        {
            get
            {
                if (GroupNode.Attributes["Height"] != null)
                {
                    return GroupNode.Attributes["Height"].Value;
                }
                else
                {
                    // Only the menu's start group inherits the menu's own height, and only when
                    // that height is not empty; every other group without the attribute reads as
                    // null.
                    if (IsStartGroup())
                    {
                        if (!(Menu.Height.IsEmpty))
                        {
                            return Menu.Height.ToString();
                        }
                    }
                    return null;
                }
            }
            set
            {
                if (value == null)
                {
                    GroupNode.RemoveAttribute("Height");
                    return;
                }
                GroupNode.SetAttribute("Height", value.ToString());
            }
        }

        public string ID
        {
            get
            {
                if (GroupNode.Attributes["ID"] != null)
                {
                    return GroupNode.Attributes["ID"].Value;
                }
                else
                {
                    return null;
                }
            }
            set
            {
                if (value == null)
                {
                    GroupNode.RemoveAttribute("ID");
                }
                else
                {
                    GroupNode.SetAttribute("ID", value);
                }
                // Runs after the attribute change, including removal, so Menu.Groups.UpdateGroups
                // sees the element's new ID.
                Menu.Groups.UpdateGroups();
            }
        }

        /// <summary>
        /// The four flags below are read-only here and only reflect attributes already on the
        /// element; Boolean.Parse accepts "true" or "false" in any letter case and throws
        /// FormatException on other text.
        /// </summary>
        public bool IsChildForceHighlighted
        {
            get
            {
                if (GroupNode.Attributes["IsChildForceHighlighted"] != null)
                {
                    return Boolean.Parse(GroupNode.Attributes["IsChildForceHighlighted"].Value);
                }
                else
                {
                    return false;
                }
            }
        }

        public bool IsChildSelected
        {
            get
            {
                if (GroupNode.Attributes["IsChildSelected"] != null)
                {
                    return Boolean.Parse(GroupNode.Attributes["IsChildSelected"].Value);
                }
                else
                {
                    return false;
                }
            }
        }

        public bool IsForceHighlighted
        {
            get
            {
                if (GroupNode.Attributes["IsForceHighlighted"] != null)
                {
                    return Boolean.Parse(GroupNode.Attributes["IsForceHighlighted"].Value);
                }
                else
                {
                    return false;
                }
            }
        }

        public bool IsSelected
        {
            get
            {
                if (GroupNode.Attributes["IsSelected"] != null)
                {
                    return Boolean.Parse(GroupNode.Attributes["IsSelected"].Value);
                }
                else
                {
                    return false;
                }
            }
        }

        /// <summary>
        /// Falls back to the menu's DefaultItemSpacing rather than 0; like the offsets, the setter
        /// always writes the attribute and cannot remove it.
        /// </summary>
        public int ItemSpacing
        {
            get
            {
                if (GroupNode.Attributes["ItemSpacing"] != null)
                {
                    return Int32.Parse(GroupNode.Attributes["ItemSpacing"].Value);
                }
                else
                {
                    return Menu.DefaultItemSpacing;
                }
            }
            set
            {
                GroupNode.SetAttribute("ItemSpacing", value.ToString());
            }
        }

        /// <summary>
        /// An absent attribute reads as "vertical"; stored values are lowercased on read but kept
        /// as given on write.
        /// </summary>
        public string Orientation
        {
            get
            {
                if (GroupNode.Attributes["Orientation"] != null)
                {
                    return GroupNode.Attributes["Orientation"].Value.ToLower();
                }
                else
                {
                    return "vertical";
                }
            }
            set
            {
                if (value == null)
                {
                    GroupNode.RemoveAttribute("Orientation");
                    return;
                }
                GroupNode.SetAttribute("Orientation", value);
            }
        }

        /// <summary>
        /// Resolved once in the constructor, so it reflects the element's position in the XML at
        /// construction time.
        /// </summary>
        public MenuItem ParentItem
        {
            get
            {
                return this._ParentItem;
            }
        }

        /// <summary>
        /// Same attribute-then-menu-default lookup as ChildSelectedCssClass.
        /// </summary>
        public string SelectedCssClass
        {
            get
            {
                if (GroupNode.Attributes["SelectedCssClass"] != null)
                {
                    return GroupNode.Attributes["SelectedCssClass"].Value;
                }
                else if (Menu.DefaultGroupSelectedCssClass != null)
                {
                    return Menu.DefaultGroupSelectedCssClass;
                }
                else
                {
                    return null;
                }
            }
            set
            {
                if (value == null)
                {
                    GroupNode.RemoveAttribute("SelectedCssClass");
                }
                else
                {
                    GroupNode.SetAttribute("SelectedCssClass", value);
                }
            }
        }

        public string Width
        {
            get
            {
                if (GroupNode.Attributes["Width"] != null)
                {
                    return GroupNode.Attributes["Width"].Value;
                }
                else
                {
                    // Same start-group rule as Height, using the menu's width.
                    if (IsStartGroup())
                    {
                        if (!(Menu.Width.IsEmpty))
                        {
                            return Menu.Width.ToString();
                        }
                    }
                    return null;
                }
            }
            set
            {
                if (value == null)
                {
                    GroupNode.RemoveAttribute("Width");
                    return;
                }
                GroupNode.SetAttribute("Width", value.ToString());
            }
        }

        public MenuItems Items
        {
            // Each access builds a new MenuItems over the same element, so changes made through it
            // go straight into the XML but the wrapper itself is not cached.
            get { return new MenuItems(this.GroupNode, Menu); }
        }

        /// <summary>
        /// Copied from the element's ClientSideID attribute in the constructor and left null when
        /// the attribute is absent.
        /// </summary>
        internal string ClientSideID;
        /// <summary>
        /// The element behind every property; all reads and writes go through its attributes.
        /// </summary>
        internal XmlElement GroupNode;

        /// <summary>
        /// The owning menu, used for defaults, the start-group check and group updates.
        /// </summary>
        protected ASPnetMenu Menu;

        private MenuItem _ParentItem;

        /// <summary>
        /// GroupNode and Menu must be assigned before GetParentItem runs, because it reads both.
        /// </summary>
        public MenuGroup(System.Xml.XmlElement node, ASPnetMenu menu)
        {
            GroupNode = node;
            Menu = menu;
            this._ParentItem = GetParentItem();

            if (node.Attributes["ClientSideID"] != null)
            {
                ClientSideID = node.Attributes["ClientSideID"].Value;
            }

            int tmpMaxLeftIconWidth = 0;
            int tmpMaxRightIconWidth = 0;

            // Only direct children accepted by Util.IsNodeMenuItem count; items inside nested
            // groups are not scanned. Example: children with LeftIconWidth 16, none and 24 give
            // MaxLeftIconWidth 24; a zero or negative width never beats the starting 0.
            foreach (XmlNode innerNode in node.ChildNodes)
            {
                if (Util.IsNodeMenuItem(innerNode))
                {
                    if (innerNode.Attributes["LeftIconWidth"] != null && Int32.Parse(innerNode.Attributes["LeftIconWidth"].Value) > tmpMaxLeftIconWidth)
                    {
                        tmpMaxLeftIconWidth = Int32.Parse(innerNode.Attributes["LeftIconWidth"].Value);
                    }
                    if (innerNode.Attributes["RightIconWidth"] != null && Int32.Parse(innerNode.Attributes["RightIconWidth"].Value) > tmpMaxRightIconWidth)
                    {
                        tmpMaxRightIconWidth = Int32.Parse(innerNode.Attributes["RightIconWidth"].Value);
                    }
                }
            }

            // Assigned after the loop, so a non-integer width that throws from Int32.Parse leaves
            // both fields at their initial 0.
            MaxLeftIconWidth = tmpMaxLeftIconWidth;
            MaxRightIconWidth = tmpMaxRightIconWidth;
        }

        /// <summary>
        /// A group element directly under MenuData is top-level and has no parent item. Otherwise
        /// the parent element is taken as the owning item and its parent as that item's group;
        /// constructing that MenuGroup runs this method again, so construction walks every ancestor
        /// up to the top level.
        /// </summary>
        private MenuItem GetParentItem()
        {
            XmlElement parentNode = (XmlElement)GroupNode.ParentNode;
            if (parentNode.Name == "MenuData")
            {
                // No parent items
                return null;
            }

            XmlElement grandParentNode = (XmlElement)parentNode.ParentNode;
            
            return new MenuItem(parentNode, new MenuGroup(grandParentNode, Menu), Menu);
        }

        protected bool IsStartGroup()
        {
            // Compares element references, not IDs, so this is true only for the exact element the
            // menu holds as its start group.
            return (Menu.StartGroupNode == GroupNode);
        }
    }
}
