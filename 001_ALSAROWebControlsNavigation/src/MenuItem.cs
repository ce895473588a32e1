/*
 * Presents one XmlElement of a menu's XML definition as a menu item whose properties are live
 * views onto that element's attributes, so every change lands straight in the shared XML tree.
 * String attributes treat absence as unset, Boolean ones are stored as True/False text and parsed
 * on read, and icon sizes read as -1 when missing. Image and icon paths are stored relative to the
 * owning menu's ImagesBaseURL, which getters prepend and setters strip. CSS-class getters fall
 * back to the menu's Default... classes, then to built-in names under useDefaultStyle. Selection
 * and forced highlighting go through the owning ASPnetMenu.
 */
namespace ALSARO.WebControls.Navigation
{
	using System;
	using System.Drawing;
	using System.Resources;
	using System.Xml;

	/// <summary>
	/// Keeps no copies of attribute values, only the element, the menu, the parent group and a
	/// cached client ID, so two MenuItem objects built over the same XmlElement see each other's
	/// edits at once.
	/// </summary>
	public class MenuItem
	{
		/********* Declaration of private members **************/
		private MenuGroup _ParentGroup;
		
		/********* Declaration of internal members **************/
		internal ASPnetMenu Menu;
		/// <summary>
		/// Backing element for nearly every property; writes go straight to its attributes, so the
		/// XML tree is the single record of this item's settings.
		/// </summary>
		internal XmlElement ItemNode;
		/// <summary>
		/// Copied once from the ClientSideID attribute by the constructor and left null when that
		/// attribute is missing; later changes to the attribute are not picked up here.
		/// </summary>
		internal String ClientSideID;

		/****** Definition of public properties ********/
	public String Alt
	{
	    get
	    {
	        // The attribute indexer returns null for a missing attribute, which is why it is
	        // tested before .Value is touched; a missing Alt reads as null.
	        if( ItemNode.Attributes["Alt"] != null )
	        {
	            return ItemNode.Attributes["Alt"].Value;
	        }
			return null;
	    }
	    set
	    {
            // Null is the unset marker for every string property in this class: it removes the
            // attribute rather than storing anything, so the getter falls back to its default
            // again, which for Alt is null.
            if ( value == null )
			{
			    this.ItemNode.RemoveAttribute( "Alt" );
			}
			else
			{
				ItemNode.SetAttribute("Alt", value);
			}
	    }
	}

	public bool CausesValidation
	{
		get
		{
			// An item-level attribute overrides the menu; without one the item inherits
			// Menu.CausesValidation, so changing the menu setting affects every item that never
			// had this property assigned.
			if (ItemNode.Attributes["CausesValidation"] != null)
			{
				// Boolean.Parse accepts only True or False in any letter case; other stored text
				// throws FormatException here, and the same holds for every Boolean getter in this
				// class.
				return Boolean.Parse(ItemNode.Attributes["CausesValidation"].Value);
			}
			return Menu.CausesValidation;
		}
		set
		{
			// Always writes the attribute, even when the value equals the menu's, so once assigned
			// the item no longer follows later changes to Menu.CausesValidation.
			ItemNode.SetAttribute("CausesValidation", value.ToString());
		}
	}

	public String ChildExpandedCssClass
	{
		get
		{
			// Resolution order is the item's own attribute, then the menu default, then a built-in
			// class. Example: no attribute, Image null and DefaultItemChildExpandedCssClass
			// "subOpen" gives "subOpen"; with an Image set the default is skipped and the result
			// is "aspnmID" if useDefaultStyle is on, else null.
			if (ItemNode.Attributes["ChildExpandedCssClass"] != null)
			{
					return ItemNode.Attributes["ChildExpandedCssClass"].Value;
			}
			// The menu-wide default applies only to items without an Image, and this holds for
			// each CSS-class getter here; because Image is virtual, an override of Image also
			// changes which class these getters return.
			if (Image == null && Menu.DefaultItemChildExpandedCssClass != null)
			{
				return Menu.DefaultItemChildExpandedCssClass;
			}
			if( Menu.useDefaultStyle )
			{
				return "aspnmID";
			}
			return null;
		}
		set
		{
			if ( value == null )
			{
				this.ItemNode.RemoveAttribute( "ChildExpandedCssClass" );
			}
			else if ( value != "aspnmID" )
			{
					this.ItemNode.SetAttribute( "ChildExpandedCssClass", value );
			}
		}
	}

	public String ChildExpandedImage
	{
		get	{
			// Stored relative to Menu.ImagesBaseURL and returned absolute. Example: base "img/"
			// and stored "open.gif" read back as "img/open.gif"; with no base URL the stored text
			// comes back unchanged.
			if( this.ItemNode.Attributes["ChildExpandedImage"] != null)
			{
				if (Menu.ImagesBaseURL != null)
				{
					return Menu.ImagesBaseURL + ItemNode.Attributes["ChildExpandedImage"].Value;
				}
				else
				{
					return ItemNode.Attributes["ChildExpandedImage"].Value;
				}
			}
			return null;
		}
		set
		{
			if ( value == null )
			{
				ItemNode.RemoveAttribute("ChildExpandedImage");
			}
			else
			{
				if (Menu.ImagesBaseURL != null)
				{
					// Replace strips every occurrence of the base URL, not just a leading one.
					// With base "img/", assigning "img/open.gif" stores "open.gif" and reads back
					// as "img/open.gif"; assigning "other/x.gif" is stored as given and reads back
					// as "img/other/x.gif".
					ItemNode.SetAttribute("ChildExpandedImage", value.Replace(Menu.ImagesBaseURL, ""));
				}
				else
				{
					ItemNode.SetAttribute("ChildExpandedImage", value);
				}
			}
		}
	}

	/// <summary>
	/// Same relative-path storage as ChildExpandedImage; because the prefix is added on every read,
	/// changing ImagesBaseURL later changes every path these getters return without touching the
	/// XML.
	/// </summary>
	public String ChildExpandedLeftIcon
	{
		get
		{
			if( this.ItemNode.Attributes["ChildExpandedLeftIcon"] != null)
			{
				if (Menu.ImagesBaseURL != null)
				{
					return Menu.ImagesBaseURL + ItemNode.Attributes["ChildExpandedLeftIcon"].Value;
				}
				else
				{
					return ItemNode.Attributes["ChildExpandedLeftIcon"].Value;
				}
			}
			return null;
		}
		set
		{
			if ( value == null )
			{
				ItemNode.RemoveAttribute("ChildExpandedLeftIcon");
			}
			else
			{
				if (Menu.ImagesBaseURL != null)
				{
					ItemNode.SetAttribute("ChildExpandedLeftIcon", value.Replace(Menu.ImagesBaseURL, ""));
				}
				else
				{
					ItemNode.SetAttribute("ChildExpandedLeftIcon", value);
				}
			}
		}
	}

	public String ChildExpandedRightIcon
	{
		get
		{
			if( this.ItemNode.Attributes["ChildExpandedRightIcon"] != null)
			{
				if (Menu.ImagesBaseURL != null)
				{
					return Menu.ImagesBaseURL + ItemNode.Attributes["ChildExpandedRightIcon"].Value;
				}
				else
				{
					return ItemNode.Attributes["ChildExpandedRightIcon"].Value;
				}
			}
			return null;
		}
		set
		{
			if ( value == null )
			{
				ItemNode.RemoveAttribute("ChildExpandedRightIcon");
			}
			else
			{
				if (Menu.ImagesBaseURL != null)
				{
					ItemNode.SetAttribute("ChildExpandedRightIcon", value.Replace(Menu.ImagesBaseURL, ""));
				}
				else
				{
					ItemNode.SetAttribute("ChildExpandedRightIcon", value);
				}
			}
		}
	}

	/// <summary>
	/// Follows the same three-step fallback as ChildExpandedCssClass, using
	/// DefaultItemChildSelectedCssClass and the built-in "aspnmI", the same built-in name CssClass
	/// uses.
	/// </summary>
	public String ChildSelectedCssClass
	{
		get
		{
			if( this.ItemNode.Attributes["ChildSelectedCssClass"] != null)
			{
					return ItemNode.Attributes["ChildSelectedCssClass"].Value;
			}
			if (Image == null && Menu.DefaultItemChildSelectedCssClass != null)
			{
				return Menu.DefaultItemChildSelectedCssClass;
			}
			if( Menu.useDefaultStyle )
			{
				return "aspnmI";
			}
			return null;
		}
		set
		{
			if ( value == null )
			{
				this.ItemNode.RemoveAttribute( "ChildSelectedCssClass" );
			}
			else if ( value != "aspnmI" )
			{
					this.ItemNode.SetAttribute( "ChildSelectedCssClass", value );
			}
		}
	}

	/// <summary>
	/// Built-in fallback here is "aspnmID", the same name ChildExpandedCssClass and CssClassDown
	/// use, so with useDefaultStyle on and no attributes or menu defaults those three read alike.
	/// </summary>
	public String ChildSelectedCssClassDown
	{
		get
		{
			if( this.ItemNode.Attributes["ChildSelectedCssClassDown"] != null)
			{
					return ItemNode.Attributes["ChildSelectedCssClassDown"].Value;
			}
			if (Image == null && Menu.DefaultItemChildSelectedCssClassDown != null)
			{
				return Menu.DefaultItemChildSelectedCssClassDown;
			}
			if( Menu.useDefaultStyle )
			{
				return "aspnmID";
			}
			return null;
		}
		set
		{
			if ( value == null )
			{
				this.ItemNode.RemoveAttribute( "ChildSelectedCssClassDown" );
			}
			else if ( value != "aspnmID" )
			{
					this.ItemNode.SetAttribute( "ChildSelectedCssClassDown", value );
			}
		}
	}

	/// <summary>
	/// Built-in fallback is "aspnmIO"; the setter skips exactly that string, so assigning it leaves
	/// any stored attribute untouched.
	/// </summary>
	public String ChildSelectedCssClassOver
	{
		get
		{
			if( this.ItemNode.Attributes["ChildSelectedCssClassOver"] != null)
			{
					return ItemNode.Attributes["ChildSelectedCssClassOver"].Value;
			}
			if (Image == null && Menu.DefaultItemChildSelectedCssClassOver != null)
			{
				return Menu.DefaultItemChildSelectedCssClassOver;
			}
			if( Menu.useDefaultStyle )
			{
				return "aspnmIO";
			}
			return null;
		}
		set
		{
			if ( value == null )
			{
				this.ItemNode.RemoveAttribute( "ChildSelectedCssClassOver" );
			}
			else if ( value != "aspnmIO" )
			{
					this.ItemNode.SetAttribute( "ChildSelectedCssClassOver", value );
			}
		}
	}

	/// <summary>
	/// This and the ChildSelected image and icon properties after it share the relative-path rule:
	/// the getter prepends ImagesBaseURL, the setter strips it, and null removes the attribute.
	/// </summary>
	public String ChildSelectedImage
	{
		get
		{
			if( this.ItemNode.Attributes["ChildSelectedImage"] != null)
			{
				if (Menu.ImagesBaseURL != null)
				{
					return Menu.ImagesBaseURL + ItemNode.Attributes["ChildSelectedImage"].Value;
				}
				else
				{
					return ItemNode.Attributes["ChildSelectedImage"].Value;
				}
			}
			return null;
		}
		set
		{
			if ( value == null )
			{
				ItemNode.RemoveAttribute("ChildSelectedImage");
			}
			else
			{
				if (Menu.ImagesBaseURL != null)
				{
					ItemNode.SetAttribute("ChildSelectedImage", value.Replace(Menu.ImagesBaseURL, ""));
				}
				else
				{
					ItemNode.SetAttribute("ChildSelectedImage", value);
				}
			}
		}
	}

	public String ChildSelectedImageDown
	{
		get
		{
			if( this.ItemNode.Attributes["ChildSelectedImageDown"] != null)
			{
				if (Menu.ImagesBaseURL != null)
				{
					return Menu.ImagesBaseURL + ItemNode.Attributes["ChildSelectedImageDown"].Value;
				}
				else
				{
					return ItemNode.Attributes["ChildSelectedImageDown"].Value;
				}
			}
			return null;
		}
		set
		{
			if ( value == null )
			{
				ItemNode.RemoveAttribute("ChildSelectedImageDown");
			}
			else
			{
				if (Menu.ImagesBaseURL != null)
				{
					ItemNode.SetAttribute("ChildSelectedImageDown", value.Replace(Menu.ImagesBaseURL, ""));
				}
				else
				{
					ItemNode.SetAttribute("ChildSelectedImageDown", value);
				}
			}
		}
	}

	public String ChildSelectedImageOver
	{
		get
		{
			if( this.ItemNode.Attributes["ChildSelectedImageOver"] != null)
			{
				if (Menu.ImagesBaseURL != null)
				{
					return Menu.ImagesBaseURL + ItemNode.Attributes["ChildSelectedImageOver"].Value;
				}
				else
				{
					return ItemNode.Attributes["ChildSelectedImageOver"].Value;
				}
			}
			return null;
		}
		set
		{
			if ( value == null )
			{
				ItemNode.RemoveAttribute("ChildSelectedImageOver");
			}
			else
			{
				if (Menu.ImagesBaseURL != null)
				{
					ItemNode.SetAttribute("ChildSelectedImageOver", value.Replace(Menu.ImagesBaseURL, ""));
				}
				else
				{
					ItemNode.SetAttribute("ChildSelectedImageOver", value);
				}
			}
		}
	}

	public String ChildSelectedLeftIcon
	{
		get
		{
			if( this.ItemNode.Attributes["ChildSelectedLeftIcon"] != null)
			{
				if (Menu.ImagesBaseURL != null)
				{
					return Menu.ImagesBaseURL + ItemNode.Attributes["ChildSelectedLeftIcon"].Value;
				}
				else
				{
					return ItemNode.Attributes["ChildSelectedLeftIcon"].Value;
				}
			}
			return null;
		}
		set
		{
			if ( value == null )
			{
				ItemNode.RemoveAttribute("ChildSelectedLeftIcon");
			}
			else
			{
				if (Menu.ImagesBaseURL != null)
				{
					ItemNode.SetAttribute("ChildSelectedLeftIcon", value.Replace(Menu.ImagesBaseURL, ""));
				}
				else
				{
					ItemNode.SetAttribute("ChildSelectedLeftIcon", value);
				}
			}
		}
	}

	public String ChildSelectedLeftIconDown
	{
		get
		{
			if( this.ItemNode.Attributes["ChildSelectedLeftIconDown"] != null)
			{
				if (Menu.ImagesBaseURL != null)
				{
					return Menu.ImagesBaseURL + ItemNode.Attributes["ChildSelectedLeftIconDown"].Value;
				}
				else
				{
					return ItemNode.Attributes["ChildSelectedLeftIconDown"].Value;
				}
			}
			return null;
		}
		set
		{
			if ( value == null )
			{
				ItemNode.RemoveAttribute("ChildSelectedLeftIconDown");
			}
			else
			{
				if (Menu.ImagesBaseURL != null)
				{
					ItemNode.SetAttribute("ChildSelectedLeftIconDown", value.Replace(Menu.ImagesBaseURL, ""));
				}
				else
				{
					ItemNode.SetAttribute("ChildSelectedLeftIconDown", value);
				}
			}
		}
	}

	public String ChildSelectedLeftIconOver
	{
		get
		{
			if( this.ItemNode.Attributes["ChildSelectedLeftIconOver"] != null)
			{
				if (Menu.ImagesBaseURL != null)
				{
					return Menu.ImagesBaseURL + ItemNode.Attributes["ChildSelectedLeftIconOver"].Value;
				}
				else
				{
					return ItemNode.Attributes["ChildSelectedLeftIconOver"].Value;
				}
			}
			return null;
		}
		set
		{
			if ( value == null )
			{
				ItemNode.RemoveAttribute("ChildSelectedLeftIconOver");
			}
			else
			{
				if (Menu.ImagesBaseURL != null)
				{
					ItemNode.SetAttribute("ChildSelectedLeftIconOver", value.Replace(Menu.ImagesBaseURL, ""));
				}
				else
				{
					ItemNode.SetAttribute("ChildSelectedLeftIconOver", value);
				}
			}
		}
	}

	public String ChildSelectedRightIcon
	{
		get
		{
			if( this.ItemNode.Attributes["ChildSelectedRightIcon"] != null)
			{
				if (Menu.ImagesBaseURL != null)
				{
					return Menu.ImagesBaseURL + ItemNode.Attributes["ChildSelectedRightIcon"].Value;
				}
				else
				{
					return ItemNode.Attributes["ChildSelectedRightIcon"].Value;
				}
			}
			return null;
		}
		set
		{
			if ( value == null )
			{
				ItemNode.RemoveAttribute("ChildSelectedRightIcon");
			}
			else
			{
				if (Menu.ImagesBaseURL != null)
				{
					ItemNode.SetAttribute("ChildSelectedRightIcon", value.Replace(Menu.ImagesBaseURL, ""));
				}
				else
				{
					ItemNode.SetAttribute("ChildSelectedRightIcon", value);
				}
			}
		}
	}

	public String ChildSelectedRightIconDown
	{
		get
		{
			if( this.ItemNode.Attributes["ChildSelectedRightIconDown"] != null)
			{
				if (Menu.ImagesBaseURL != null)
				{
					return Menu.ImagesBaseURL + ItemNode.Attributes["ChildSelectedRightIconDown"].Value;
				}
				else
				{
					return ItemNode.Attributes["ChildSelectedRightIconDown"].Value;
				}
			}
			return null;
		}
		set
		{
			if ( value == null )
			{
				ItemNode.RemoveAttribute("ChildSelectedRightIconDown");
			}
			else
			{
				if (Menu.ImagesBaseURL != null)
				{
					ItemNode.SetAttribute("ChildSelectedRightIconDown", value.Replace(Menu.ImagesBaseURL, ""));
				}
				else
				{
					ItemNode.SetAttribute("ChildSelectedRightIconDown", value);
				}
			}
		}
	}

	public String ChildSelectedRightIconOver
	{
		get
		{
			if( this.ItemNode.Attributes["ChildSelectedRightIconOver"] != null)
			{
				if (Menu.ImagesBaseURL != null)
				{
					return Menu.ImagesBaseURL + ItemNode.Attributes["ChildSelectedRightIconOver"].Value;
				}
				else
				{
					return ItemNode.Attributes["ChildSelectedRightIconOver"].Value;
				}
			}
			return null;
		}
		set
		{
			if ( value == null )
			{
				ItemNode.RemoveAttribute("ChildSelectedRightIconOver");
			}
			else
			{
				if (Menu.ImagesBaseURL != null)
				{
					ItemNode.SetAttribute("ChildSelectedRightIconOver", value.Replace(Menu.ImagesBaseURL, ""));
				}
				else
				{
					ItemNode.SetAttribute("ChildSelectedRightIconOver", value);
				}
			}
		}
	}

	/// <summary>
	/// Script text stored as given; its presence alone makes an enabled item clickable in
	/// IsClickable, but it does not count toward IsSelectable.
	/// </summary>
	public String ClientSideOnClick
	{
		get
		{
			if( this.ItemNode.Attributes["ClientSideOnClick"] != null)
			{
					return ItemNode.Attributes["ClientSideOnClick"].Value;
			}
			return null;
		}
		set
		{
			if ( value == null )
			{
				this.ItemNode.RemoveAttribute("ClientSideOnClick");
			}
			else
			{
				ItemNode.SetAttribute("ClientSideOnClick", value);
			}
		}
	}

	

	/// <summary>
	/// Declared virtual together with its Down and Over variants, so a subclass can replace the
	/// whole fallback chain.
	/// </summary>
	public virtual String CssClass
	{
		get
		{
			// Example: no CssClass attribute, Image null and DefaultItemCssClass "item" yields
			// "item"; the same item with Image "a.gif" yields "aspnmI" when useDefaultStyle is on
			// and null when it is off.
			if( this.ItemNode.Attributes["CssClass"] != null)
			{
					return ItemNode.Attributes["CssClass"].Value;
			}
			if (Image == null && Menu.DefaultItemCssClass != null)
			{
				return Menu.DefaultItemCssClass;
			}
			if( Menu.useDefaultStyle )
			{
				return "aspnmI";
			}
			return null;
		}
		set
		{
			if ( value == null )
			{
				this.ItemNode.RemoveAttribute( "CssClass" );
			}
			else if ( value != "aspnmI" )
			{
					this.ItemNode.SetAttribute( "CssClass", value );
			}
		}
	}

	public virtual String CssClassDown
	{
		get
		{
			if( this.ItemNode.Attributes["CssClassDown"] != null)
			{
					return ItemNode.Attributes["CssClassDown"].Value;
			}
			if (Image == null && Menu.DefaultItemCssClassDown != null)
			{
				return Menu.DefaultItemCssClassDown;
			}
			if( Menu.useDefaultStyle )
			{
				return "aspnmID";
			}
			return null;
		}
		set
		{
			if ( value == null )
			{
				this.ItemNode.RemoveAttribute( "CssClassDown" );
			}
			else if ( value != "aspnmID" )
			{
					this.ItemNode.SetAttribute( "CssClassDown", value );
			}
		}
	}

	public virtual String CssClassOver
	{
		get
		{
			if( this.ItemNode.Attributes["CssClassOver"] != null)
			{
					return ItemNode.Attributes["CssClassOver"].Value;
			}
			if (Image == null && Menu.DefaultItemCssClassOver != null)
			{
				return Menu.DefaultItemCssClassOver;
			}
			if( Menu.useDefaultStyle )
			{
				return "aspnmIO";
			}
			return null;
		}
		set
		{
			if ( value == null )
			{
				this.ItemNode.RemoveAttribute( "CssClassOver" );
			}
			else if ( value != "aspnmIO" )
			{
					this.ItemNode.SetAttribute( "CssClassOver", value );
			}
		}
	}

	public String Height
	{
		get
		{
			// Kept as free text and never parsed, unlike the icon sizes, so values with units pass
			// through; value.ToString() on a string returns the same string.
			if( ItemNode.Attributes["Height"] != null)
			{
					return ItemNode.Attributes["Height"].Value;
			}
			return null;
		}
		set
		{
			if ( value == null )
			{
				ItemNode.RemoveAttribute("Height");
			}
			else
			{
				ItemNode.SetAttribute("Height", value.ToString());
			}
		}
	}

	/// <summary>
	/// ID is matched against Menu.PostBackItemID in the constructor and counts toward both
	/// IsClickable and IsSelectable, so clearing it makes an item without a URL unselectable.
	/// </summary>
	public String ID
	{
		get
		{
			if( ItemNode.Attributes["ID"] != null)
			{
				return ItemNode.Attributes["ID"].Value;
			}
			return null;
		}
		set
		{
			if ( value == null )
			{
				ItemNode.RemoveAttribute("ID");
			}
			else
			{
				ItemNode.SetAttribute("ID", value);
			}
		}
	}

	/// <summary>
	/// Beyond its own value, Image gates the menu-wide CSS defaults: every CSS-class getter here
	/// tests Image == null, never ImageDown or ImageOver, before using a Default... class.
	/// </summary>
	public virtual String Image
	{
		get	{
			if( this.ItemNode.Attributes["Image"] != null)
			{
				if (Menu.ImagesBaseURL != null)
				{
					return Menu.ImagesBaseURL + ItemNode.Attributes["Image"].Value;
				}
				else
				{
					return ItemNode.Attributes["Image"].Value;
				}
			}
			return null;
		}
		set
		{
			if ( value == null )
			{
				ItemNode.RemoveAttribute("Image");
			}
			else
			{
				if (Menu.ImagesBaseURL != null)
				{
					ItemNode.SetAttribute("Image", value.Replace(Menu.ImagesBaseURL, ""));
				}
				else
				{
					ItemNode.SetAttribute("Image", value);
				}
			}
		}
	}

	/// <summary>
	/// Shares Image's relative-path storage but plays no part in CSS-class resolution.
	/// </summary>
	public virtual String ImageDown
	{
		get	{
			if( this.ItemNode.Attributes["ImageDown"] != null)
			{
				if (Menu.ImagesBaseURL != null)
				{
					return Menu.ImagesBaseURL + ItemNode.Attributes["ImageDown"].Value;
				}
				else
				{
					return ItemNode.Attributes["ImageDown"].Value;
				}
			}
			return null;
		}
		set
		{
			if ( value == null )
			{
				ItemNode.RemoveAttribute("ImageDown");
			}
			else
			{
				if (Menu.ImagesBaseURL != null)
				{
					ItemNode.SetAttribute("ImageDown", value.Replace(Menu.ImagesBaseURL, ""));
				}
				else
				{
					ItemNode.SetAttribute("ImageDown", value);
				}
			}
		}
	}

	public virtual String ImageOver
	{
		get	{
			if( this.ItemNode.Attributes["ImageOver"] != null)
			{
				if (Menu.ImagesBaseURL != null)
				{
					return Menu.ImagesBaseURL + ItemNode.Attributes["ImageOver"].Value;
				}
				else
				{
					return ItemNode.Attributes["ImageOver"].Value;
				}
			}
			return null;
		}
		set
		{
			if ( value == null )
			{
				ItemNode.RemoveAttribute("ImageOver");
			}
			else
			{
				if (Menu.ImagesBaseURL != null)
				{
					ItemNode.SetAttribute("ImageOver", value.Replace(Menu.ImagesBaseURL, ""));
				}
				else
				{
					ItemNode.SetAttribute("ImageOver", value);
				}
			}
		}
	}

	/// <summary>
	/// Read-only: no member of this class writes IsChildForceHighlighted or IsChildSelected, and a
	/// missing attribute reads as false.
	/// </summary>
	public Boolean IsChildForceHighlighted
	{
		get	
		{
			return (ItemNode.Attributes["IsChildForceHighlighted"] != null && Boolean.Parse(ItemNode.Attributes["IsChildForceHighlighted"].Value));
		}
	}

	public Boolean IsChildSelected
	{
		get	
		{
			return (ItemNode.Attributes["IsChildSelected"] != null && Boolean.Parse(ItemNode.Attributes["IsChildSelected"].Value));
		}
	}

	public Boolean IsForceHighlighted
	{
		get	
		{
			// The getter reads this node's attribute, but the setter never writes it; it hands the
			// item to Menu.ForceHighlightedItem, and whatever attribute change follows is up to
			// that menu property.
			return (this.ItemNode.Attributes["IsForceHighlighted"] != null && Boolean.Parse(ItemNode.Attributes["IsForceHighlighted"].Value));
		}
		set
		{
			// Compares with the current state first, so assigning the value it already has does
			// nothing, and assigning false clears the menu's force-highlighted item only when this
			// item reads as force-highlighted.
			if (value && !IsForceHighlighted)
			{	Menu.ForceHighlightedItem = this;	}
			else if (!value && IsForceHighlighted)
			{	Menu.ForceHighlightedItem = null;	}
		}
	}

	public Boolean IsDisabled
	{
		get
		{
			// Unlike the string properties, the Boolean setters always write, storing False rather
			// than removing the attribute; while this reads True, both IsClickable and
			// IsSelectable return false.
			return (this.ItemNode.Attributes["IsDisabled"] != null && Boolean.Parse(ItemNode.Attributes["IsDisabled"].Value));
		}
		set
		{
			ItemNode.SetAttribute( "IsDisabled", value.ToString() );
		}
	}

	public Boolean IsSelected
	{
		get
		{
			return (this.ItemNode.Attributes["IsSelected"] != null && Boolean.Parse(ItemNode.Attributes["IsSelected"].Value));
		}
		set
		{
			// True makes this item Menu.SelectedItem; false clears SelectedItem only when this
			// item currently reads as selected, so deselecting one item cannot clear another
			// item's selection.
			if (value && !IsSelected)
			{	Menu.SelectedItem = this;	}
			else if (!value && IsSelected)
			{	Menu.SelectedItem = null;	}
		}
	}

	public Boolean IsVisible
	{
		get
		{
			// The only Boolean here that defaults to true: a missing attribute means visible, and
			// only stored False hides the item.
			return (this.ItemNode.Attributes["IsVisible"] == null || Boolean.Parse(ItemNode.Attributes["IsVisible"].Value));
		}
		set
		{
			ItemNode.SetAttribute( "IsVisible", value.ToString() );
		}
	}

	public String ItemType
	{
		get
		{
			if( ItemNode.Attributes["ItemType"] != null)
			{
					// Lowercased on read but stored as assigned, so setting "Separator" writes
					// "Separator" and reads back "separator"; compare the result against lowercase
					// text.
					return ItemNode.Attributes["ItemType"].Value.ToLower();
			}
			return null;
		}
		set
		{
			if ( value == null )
			{
				ItemNode.RemoveAttribute("ItemType");
			}
			else
			{
				ItemNode.SetAttribute("ItemType", value);
			}
		}
	}

	public String KeyboardShortcut
	{
		get
		{
			if( this.ItemNode.Attributes["KeyboardShortcut"] != null)
			{
					return ItemNode.Attributes["KeyboardShortcut"].Value;
			}
			return null;
		}
		set
		{
			if ( value == null )
			{
				this.ItemNode.RemoveAttribute("KeyboardShortcut");
			}
			else
			{
				ItemNode.SetAttribute("KeyboardShortcut", value);
			}
		}
	}

	public String Label
	{
		get
		{
			if( this.ItemNode.Attributes["Label"] != null)
			{
					return ItemNode.Attributes["Label"].Value;
			}
			return null;
		}
		set
		{
			if ( value == null )
			{
				this.ItemNode.RemoveAttribute("Label");
			}
			else
			{
				ItemNode.SetAttribute("Label", value);
			}
		}
	}

	/// <summary>
	/// Declared virtual like Image and the other plain icon properties, so a subclass can supply
	/// its own path; this version reads ItemNode with the base-URL prefix.
	/// </summary>
	public virtual String LeftIcon
	{
		get
		{
			if( this.ItemNode.Attributes["LeftIcon"] != null)
			{
				if (Menu.ImagesBaseURL != null)
				{
					return Menu.ImagesBaseURL + ItemNode.Attributes["LeftIcon"].Value;
				}
				else
				{
					return ItemNode.Attributes["LeftIcon"].Value;
				}
			}
			return null;
		}
		set
		{
			if ( value == null )
			{
				ItemNode.RemoveAttribute("LeftIcon");
			}
			else
			{
				if (Menu.ImagesBaseURL != null)
				{
					ItemNode.SetAttribute("LeftIcon", value.Replace(Menu.ImagesBaseURL, ""));
				}
				else
				{
					ItemNode.SetAttribute("LeftIcon", value);
				}
			}
		}
	}

	public virtual String LeftIconDown
	{
		get
		{
			if( this.ItemNode.Attributes["LeftIconDown"] != null)
			{
				if (Menu.ImagesBaseURL != null)
				{
					return Menu.ImagesBaseURL + ItemNode.Attributes["LeftIconDown"].Value;
				}
				else
				{
					return ItemNode.Attributes["LeftIconDown"].Value;
				}
			}
			return null;
		}
		set
		{
			if ( value == null )
			{
				ItemNode.RemoveAttribute("LeftIconDown");
			}
			else
			{
				if (Menu.ImagesBaseURL != null)
				{
					ItemNode.SetAttribute("LeftIconDown", value.Replace(Menu.ImagesBaseURL, ""));
				}
				else
				{
					ItemNode.SetAttribute("LeftIconDown", value);
				}
			}
		}
	}

	public Int32 LeftIconHeight
	{
		get
		{
			if( this.ItemNode.Attributes["LeftIconHeight"] != null)
			{
					// Int32.Parse throws FormatException on non-numeric text; a missing attribute
					// gives -1, which keeps an unset size apart from a stored 0.
					return Int32.Parse(ItemNode.Attributes["LeftIconHeight"].Value);
			}
			return -1;
		}
		set
		{
			// The setter always writes, so there is no way to unset the size; storing -1 writes
			// "-1", which then reads the same as the missing case.
			ItemNode.SetAttribute("LeftIconHeight", value.ToString());
		}
	}

	public virtual String LeftIconOver
	{
		get
		{
			if( this.ItemNode.Attributes["LeftIconOver"] != null)
			{
				if (Menu.ImagesBaseURL != null)
				{
					return Menu.ImagesBaseURL + ItemNode.Attributes["LeftIconOver"].Value;
				}
				else
				{
					return ItemNode.Attributes["LeftIconOver"].Value;
				}
			}
			return null;
		}
		set
		{
			if ( value == null )
			{
				ItemNode.RemoveAttribute("LeftIconOver");
			}
			else
			{
				if (Menu.ImagesBaseURL != null)
				{
					ItemNode.SetAttribute("LeftIconOver", value.Replace(Menu.ImagesBaseURL, ""));
				}
				else
				{
					ItemNode.SetAttribute("LeftIconOver", value);
				}
			}
		}
	}

	public Int32 LeftIconWidth
	{
		get
		{
			if( this.ItemNode.Attributes["LeftIconWidth"] != null)
			{
					return Int32.Parse(ItemNode.Attributes["LeftIconWidth"].Value);
			}
			return -1;
		}
		set
		{
			ItemNode.SetAttribute("LeftIconWidth", value.ToString());
		}
	}

	public Boolean NoWrap
	{
		get	
		{
			// A missing attribute reads as false; the setter stores True or False and never
			// removes the attribute.
			return (ItemNode.Attributes["NoWrap"] != null && Boolean.Parse(ItemNode.Attributes["NoWrap"].Value));
		}
		set	
		{
			ItemNode.SetAttribute("NoWrap", value.ToString());
		}
	}

	public MenuGroup ParentGroup
	{
		get {
			// Fixed at construction; moving ItemNode elsewhere in the XML does not update it.
			return _ParentGroup;
		}
	}

	public virtual String RightIcon
	{
		get
		{
			if( this.ItemNode.Attributes["RightIcon"] != null)
			{
				if (Menu.ImagesBaseURL != null)
				{
					return Menu.ImagesBaseURL + ItemNode.Attributes["RightIcon"].Value;
				}
				else
				{
					return ItemNode.Attributes["RightIcon"].Value;
				}
			}
			return null;
		}
		set
		{
			if ( value == null )
			{
				ItemNode.RemoveAttribute("RightIcon");
			}
			else
			{
				if (Menu.ImagesBaseURL != null)
				{
					ItemNode.SetAttribute("RightIcon", value.Replace(Menu.ImagesBaseURL, ""));
				}
				else
				{
					ItemNode.SetAttribute("RightIcon", value);
				}
			}
		}
	}

	public virtual String RightIconDown
	{
		get
		{
			if( this.ItemNode.Attributes["RightIconDown"] != null)
			{
				if (Menu.ImagesBaseURL != null)
				{
					return Menu.ImagesBaseURL + ItemNode.Attributes["RightIconDown"].Value;
				}
				else
				{
					return ItemNode.Attributes["RightIconDown"].Value;
				}
			}
			return null;
		}
		set
		{
			if ( value == null )
			{
				ItemNode.RemoveAttribute("RightIconDown");
			}
			else
			{
				if (Menu.ImagesBaseURL != null)
				{
					ItemNode.SetAttribute("RightIconDown", value.Replace(Menu.ImagesBaseURL, ""));
				}
				else
				{
					ItemNode.SetAttribute("RightIconDown", value);
				}
			}
		}
	}

	public Int32 RightIconHeight
	{
		get
		{
			// Same -1 convention for a missing attribute as LeftIconHeight.
			if( this.ItemNode.Attributes["RightIconHeight"] != null)
			{
					return Int32.Parse(ItemNode.Attributes["RightIconHeight"].Value);
			}
			return -1;
		}
		set
		{
			ItemNode.SetAttribute("RightIconHeight", value.ToString());
		}
	}

	public virtual String RightIconOver
	{
		get
		{
			if( this.ItemNode.Attributes["RightIconOver"] != null)
			{
				if (Menu.ImagesBaseURL != null)
				{
					return Menu.ImagesBaseURL + ItemNode.Attributes["RightIconOver"].Value;
				}
				else
				{
					return ItemNode.Attributes["RightIconOver"].Value;
				}
			}
			return null;
		}
		set
		{
			if ( value == null )
			{
				ItemNode.RemoveAttribute("RightIconOver");
			}
			else
			{
				if (Menu.ImagesBaseURL != null)
				{
					ItemNode.SetAttribute("RightIconOver", value.Replace(Menu.ImagesBaseURL, ""));
				}
				else
				{
					ItemNode.SetAttribute("RightIconOver", value);
				}
			}
		}
	}

	public Int32 RightIconWidth
	{
		get
		{
			if( this.ItemNode.Attributes["RightIconWidth"] != null)
			{
					return Int32.Parse(ItemNode.Attributes["RightIconWidth"].Value);
			}
			return -1;
		}
		set
		{
			ItemNode.SetAttribute("RightIconWidth", value.ToString());
		}
	}

	public String SearchEngineLabel
	{
		get
		{
			if( this.ItemNode.Attributes["SearchEngineLabel"] != null)
			{
					return ItemNode.Attributes["SearchEngineLabel"].Value;
			}
			return null;
		}
		set
		{
			if ( value == null )
			{
				this.ItemNode.RemoveAttribute("SearchEngineLabel");
			}
			else
			{
				ItemNode.SetAttribute("SearchEngineLabel", value);
			}
		}
	}

	public String SelectedCssClass
	{
		get
		{
			// Same chain as CssClass, with DefaultItemSelectedCssClass and built-in "aspnmI", so
			// with useDefaultStyle on and no overrides a selected and an unselected item get the
			// same class name.
			if( this.ItemNode.Attributes["SelectedCssClass"] != null)
			{
					return ItemNode.Attributes["SelectedCssClass"].Value;
			}
			if (Image == null && Menu.DefaultItemSelectedCssClass != null)
			{
				return Menu.DefaultItemSelectedCssClass;
			}
			if( Menu.useDefaultStyle )
			{
				return "aspnmI";
			}
			return null;
		}
		set
		{
			if ( value == null )
			{
				this.ItemNode.RemoveAttribute( "SelectedCssClass" );
			}
			else if ( value != "aspnmI" )
			{
					this.ItemNode.SetAttribute( "SelectedCssClass", value );
			}
		}
	}

	public String SelectedCssClassDown
	{
		get
		{
			if( this.ItemNode.Attributes["SelectedCssClassDown"] != null)
			{
					return ItemNode.Attributes["SelectedCssClassDown"].Value;
			}
			if (Image == null && Menu.DefaultItemSelectedCssClassDown != null)
			{
				return Menu.DefaultItemSelectedCssClassDown;
			}
			if( Menu.useDefaultStyle )
			{
				return "aspnmID";
			}
			return null;
		}
		set
		{
			if ( value == null )
			{
				this.ItemNode.RemoveAttribute( "SelectedCssClassDown" );
			}
			else if ( value != "aspnmID" )
			{
					this.ItemNode.SetAttribute( "SelectedCssClassDown", value );
			}
		}
	}

	public String SelectedCssClassOver
	{
		get
		{
			if( this.ItemNode.Attributes["SelectedCssClassOver"] != null)
			{
					return ItemNode.Attributes["SelectedCssClassOver"].Value;
			}
			if (Image == null && Menu.DefaultItemSelectedCssClassOver != null)
			{
				return Menu.DefaultItemSelectedCssClassOver;
			}
			if( Menu.useDefaultStyle )
			{
				return "aspnmIO";
			}
			return null;
		}
		set
		{
			if ( value == null )
			{
				this.ItemNode.RemoveAttribute( "SelectedCssClassOver" );
			}
			else if ( value != "aspnmIO" )
			{
					this.ItemNode.SetAttribute( "SelectedCssClassOver", value );
			}
		}
	}

	public String SelectedImage
	{
		get
		{
			// This and the Selected image and icon properties below keep the relative-path rule;
			// each is its own attribute, so an unset SelectedImage reads null and does not fall
			// back to Image.
			if( this.ItemNode.Attributes["SelectedImage"] != null)
			{
				if (Menu.ImagesBaseURL != null)
				{
					return Menu.ImagesBaseURL + ItemNode.Attributes["SelectedImage"].Value;
				}
				else
				{
					return ItemNode.Attributes["SelectedImage"].Value;
				}
			}
			return null;
		}
		set
		{
			if ( value == null )
			{
				ItemNode.RemoveAttribute("SelectedImage");
			}
			else
			{
				if (Menu.ImagesBaseURL != null)
				{
					ItemNode.SetAttribute("SelectedImage", value.Replace(Menu.ImagesBaseURL, ""));
				}
				else
				{
					ItemNode.SetAttribute("SelectedImage", value);
				}
			}
		}
	}

	public String SelectedImageDown
	{
		get
		{
			if( this.ItemNode.Attributes["SelectedImageDown"] != null)
			{
				if (Menu.ImagesBaseURL != null)
				{
					return Menu.ImagesBaseURL + ItemNode.Attributes["SelectedImageDown"].Value;
				}
				else
				{
					return ItemNode.Attributes["SelectedImageDown"].Value;
				}
			}
			return null;
		}
		set
		{
			if ( value == null )
			{
				ItemNode.RemoveAttribute("SelectedImageDown");
			}
			else
			{
				if (Menu.ImagesBaseURL != null)
				{
					ItemNode.SetAttribute("SelectedImageDown", value.Replace(Menu.ImagesBaseURL, ""));
				}
				else
				{
					ItemNode.SetAttribute("SelectedImageDown", value);
				}
			}
		}
	}

	public String SelectedImageOver
	{
		get
		{
			if( this.ItemNode.Attributes["SelectedImageOver"] != null)
			{
				if (Menu.ImagesBaseURL != null)
				{
					return Menu.ImagesBaseURL + ItemNode.Attributes["SelectedImageOver"].Value;
				}
				else
				{
					return ItemNode.Attributes["SelectedImageOver"].Value;
				}
			}
			return null;
		}
		set
		{
			if ( value == null )
			{
				ItemNode.RemoveAttribute("SelectedImageOver");
			}
			else
			{
				if (Menu.ImagesBaseURL != null)
				{
					ItemNode.SetAttribute("SelectedImageOver", value.Replace(Menu.ImagesBaseURL, ""));
				}
				else
				{
					ItemNode.SetAttribute("SelectedImageOver", value);
				}
			}
		}
	}

	public String SelectedLeftIcon
	{
		get
		{
			if( this.ItemNode.Attributes["SelectedLeftIcon"] != null)
			{
				if (Menu.ImagesBaseURL != null)
				{
					return Menu.ImagesBaseURL + ItemNode.Attributes["SelectedLeftIcon"].Value;
				}
				else
				{
					return ItemNode.Attributes["SelectedLeftIcon"].Value;
				}
			}
			return null;
		}
		set
		{
			if ( value == null )
			{
				ItemNode.RemoveAttribute("SelectedLeftIcon");
			}
			else
			{
				if (Menu.ImagesBaseURL != null)
				{
					ItemNode.SetAttribute("SelectedLeftIcon", value.Replace(Menu.ImagesBaseURL, ""));
				}
				else
				{
					ItemNode.SetAttribute("SelectedLeftIcon", value);
				}
			}
		}
	}

	public String SelectedLeftIconDown
	{
		get
		{
			if( this.ItemNode.Attributes["SelectedLeftIconDown"] != null)
			{
				if (Menu.ImagesBaseURL != null)
				{
					return Menu.ImagesBaseURL + ItemNode.Attributes["SelectedLeftIconDown"].Value;
				}
				else
				{
					return ItemNode.Attributes["SelectedLeftIconDown"].Value;
				}
			}
			return null;
		}
		set
		{
			if ( value == null )
			{
				ItemNode.RemoveAttribute("SelectedLeftIconDown");
			}
			else
			{
				if (Menu.ImagesBaseURL != null)
				{
					ItemNode.SetAttribute("SelectedLeftIconDown", value.Replace(Menu.ImagesBaseURL, ""));
				}
				else
				{
					ItemNode.SetAttribute("SelectedLeftIconDown", value);
				}
			}
		}
	}

	public String SelectedLeftIconOver
	{
		get
		{
			if( this.ItemNode.Attributes["SelectedLeftIconOver"] != null)
			{
				if (Menu.ImagesBaseURL != null)
				{
					return Menu.ImagesBaseURL + ItemNode.Attributes["SelectedLeftIconOver"].Value;
				}
				else
				{
					return ItemNode.Attributes["SelectedLeftIconOver"].Value;
				}
			}
			return null;
		}
		set
		{
			if ( value == null )
			{
				ItemNode.RemoveAttribute("SelectedLeftIconOver");
			}
			else
			{
				if (Menu.ImagesBaseURL != null)
				{
					ItemNode.SetAttribute("SelectedLeftIconOver", value.Replace(Menu.ImagesBaseURL, ""));
				}
				else
				{
					ItemNode.SetAttribute("SelectedLeftIconOver", value);
				}
			}
		}
	}

	public String SelectedRightIcon
	{
		get
		{
			if( this.ItemNode.Attributes["SelectedRightIcon"] != null)
			{
				if (Menu.ImagesBaseURL != null)
				{
					return Menu.ImagesBaseURL + ItemNode.Attributes["SelectedRightIcon"].Value;
				}
				else
				{
					return ItemNode.Attributes["SelectedRightIcon"].Value;
				}
			}
			return null;
		}
		set
		{
			if ( value == null )
			{
				ItemNode.RemoveAttribute("SelectedRightIcon");
			}
			else
			{
				if (Menu.ImagesBaseURL != null)
				{
					ItemNode.SetAttribute("SelectedRightIcon", value.Replace(Menu.ImagesBaseURL, ""));
				}
				else
				{
					ItemNode.SetAttribute("SelectedRightIcon", value);
				}
			}
		}
	}

	public String SelectedRightIconDown
	{
		get
		{
			if( this.ItemNode.Attributes["SelectedRightIconDown"] != null)
			{
				if (Menu.ImagesBaseURL != null)
				{
					return Menu.ImagesBaseURL + ItemNode.Attributes["SelectedRightIconDown"].Value;
				}
				else
				{
					return ItemNode.Attributes["SelectedRightIconDown"].Value;
				}
			}
			return null;
		}
		set
		{
			if ( value == null )
			{
				ItemNode.RemoveAttribute("SelectedRightIconDown");
			}
			else
			{
				if (Menu.ImagesBaseURL != null)
				{
					ItemNode.SetAttribute("SelectedRightIconDown", value.Replace(Menu.ImagesBaseURL, ""));
				}
				else
				{
					ItemNode.SetAttribute("SelectedRightIconDown", value);
				}
			}
		}
	}

	public String SelectedRightIconOver
	{
		get
		{
			if( this.ItemNode.Attributes["SelectedRightIconOver"] != null)
			{
				if (Menu.ImagesBaseURL != null)
				{
					return Menu.ImagesBaseURL + ItemNode.Attributes["SelectedRightIconOver"].Value;
				}
				else
				{
					return ItemNode.Attributes["SelectedRightIconOver"].Value;
				}
			}
			return null;
		}
		set
		{
			if ( value == null )
			{
				ItemNode.RemoveAttribute("SelectedRightIconOver");
			}
			else
			{
				if (Menu.ImagesBaseURL != null)
				{
					ItemNode.SetAttribute("SelectedRightIconOver", value.Replace(Menu.ImagesBaseURL, ""));
				}
				else
				{
					ItemNode.SetAttribute("SelectedRightIconOver", value);
				}
			}
		}
	}

	public MenuGroup SubGroup
	{
		get
		{
			// Scans ChildNodes in document order and wraps the first node Util.IsNodeMenuGroup
			// accepts; each read builds a new MenuGroup, so two reads give different objects over
			// the same element, and null means no sub-group.
			foreach( XmlNode aNode in ItemNode.ChildNodes)
			{
			if (Util.IsNodeMenuGroup(aNode))
				{
					return new MenuGroup((XmlElement)aNode, Menu);
				}
			}
			return null;
		}
	}

	public String TextAlign
	{
		get
		{
			if( this.ItemNode.Attributes["TextAlign"] != null)
			{
					return ItemNode.Attributes["TextAlign"].Value;
			}
			return null;
		}
		set
		{
			if ( value == null )
			{
				this.ItemNode.RemoveAttribute("TextAlign");
			}
			else
			{
				ItemNode.SetAttribute("TextAlign", value);
			}
		}
	}

	public String URL
	{
		get
		{
			// A non-null URL alone makes an enabled item both clickable and selectable.
			if( ItemNode.Attributes["URL"] != null)
			{
					return ItemNode.Attributes["URL"].Value;
			}
			return null;
		}
		set
		{
			if ( value == null )
			{
				ItemNode.RemoveAttribute("URL");
			}
			else
			{
				ItemNode.SetAttribute("URL", value);
			}
		}
	}

	public Boolean URLAbsolute
	{
		get	
		{
			return (ItemNode.Attributes["URLAbsolute"] != null && Boolean.Parse(ItemNode.Attributes["URLAbsolute"].Value));
		}
		set	
		{
			ItemNode.SetAttribute("URLAbsolute", value.ToString());
		}
	}

	public String URLTarget
	{
		get
		{
			// The item's own target wins; otherwise the menu's DefaultTarget is returned, and null
			// comes back only when both are unset. Assigning null therefore restores the menu
			// default rather than clearing the target.
			if (ItemNode.Attributes["URLTarget"] != null)
			{
				return ItemNode.Attributes["URLTarget"].Value;
			}
			if (Menu.DefaultTarget != null)
			{
				return Menu.DefaultTarget;
			}
			return null;
		}
		set
		{
			if ( value == null )
			{
				ItemNode.RemoveAttribute("URLTarget");
			}
			else
			{
				ItemNode.SetAttribute("URLTarget", value);
			}
		}
	}

	public String Width
	{
		get
		{
			// Same free-text handling as Height.
			if( ItemNode.Attributes["Width"] != null)
			{
					return ItemNode.Attributes["Width"].Value;
			}
			return null;
		}
		set
		{
			if ( value == null )
			{
				ItemNode.RemoveAttribute("Width");
			}
			else
			{
				ItemNode.SetAttribute("Width", value.ToString());
			}
		}
	}

	/********* Declaration of internal properties **************/
	internal bool IsClickable
	{
		get
		{
			// Example: an enabled item with only ClientSideOnClick is clickable but not
			// selectable; one with only a URL is both; IsDisabled True makes both false whatever
			// else is set.
			return (!IsDisabled && (URL != null || ID != null || ClientSideOnClick != null));
		}
	}

	internal bool IsSelectable
	{
		get
		{
			// Leaves ClientSideOnClick out of the test, so a script-only item is clickable yet
			// never selectable.
			return (!IsDisabled && (URL != null || ID != null));
		}
	}

	/*********	Definition of public methods	********/	
	public MenuGroup AddSubGroup()
	{
		// Created through the owner document, since XmlDocument rejects nodes from another
		// document, and appended after existing children; no check is made for an existing
		// sub-group, so a second call adds another MenuGroup element while SubGroup still returns
		// the first matching child.
		XmlElement newNode = ItemNode.OwnerDocument.CreateElement("MenuGroup");
		ItemNode.AppendChild(newNode);
		// Runs after the append so the new element is already in the tree when
		// Menu.Groups.UpdateGroups runs; the returned MenuGroup wraps the same element.
		Menu.Groups.UpdateGroups();
		return new MenuGroup(newNode, Menu);
	}
			
	public void RemoveSubGroup()
	{
			// Removes only the first sub-group found and does nothing when there is none.
			foreach( XmlNode aNode in ItemNode.ChildNodes) {
				if (Util.IsNodeMenuGroup(aNode))
				{
					ItemNode.RemoveChild(aNode);
					Menu.Groups.UpdateGroups();
					// The break stops the foreach straight after the removal, so the loop never
					// advances over the ChildNodes list it has just changed.
					break;
				}
			}
	}

	/*********	Definition of constructors	********/
        public MenuItem(XmlElement node, MenuGroup parentGroup, ASPnetMenu menu)
        {
            // Order matters: ItemNode and Menu must be assigned before the ID and CausesValidation
            // reads below, since those getters dereference both.
            ItemNode = node;
            _ParentGroup = parentGroup;
            Menu = menu;

            if (node.Attributes["ClientSideID"] != null)
            {
                ClientSideID = node.Attributes["ClientSideID"].Value;
            }
			
            // Flags page validation when this item is the one named by PostBackItemID and it
            // causes validation, by its own attribute or the menu default. Example: PostBackItemID
            // "save", ID "save", no CausesValidation attribute and Menu.CausesValidation true sets
            // PerformPageValidate. The null test keeps items without an ID from matching an unset
            // PostBackItemID, and the flag is only ever set to true here.
            if (Menu.PostBackItemID != null
                    && Menu.PostBackItemID == this.ID
                    && this.CausesValidation)
            {
                Menu.PerformPageValidate = true;
            }
        }
    }
}
