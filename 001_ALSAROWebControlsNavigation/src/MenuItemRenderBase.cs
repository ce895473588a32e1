/*
 * Renders one menu item. The constructor settles the item's look for the current selection, parses
 * its keyboard shortcut, and registers its hover and pressed images and its shortcut on the owning
 * menu. Render picks image, icon or plain CSS output, each implemented by a subclass.
 * RenderForSearchEngine writes plain links down a limited number of levels, and the helpers build
 * the client-side click command and the expand-effect script strings.
 */
using System;
using System.Globalization;
using System.Web;
using System.Web.SessionState;
using System.Web.UI;
using System.Web.UI.WebControls;
using System.Web.UI.HtmlControls;
using System.Xml;

namespace ALSARO.WebControls.Navigation
{
	abstract class MenuItemRenderBase : MenuItem
	{
		#region API

		public abstract void RenderCssItem(HtmlTextWriter output);
		public abstract void RenderImageItem(HtmlTextWriter output);
		public abstract void RenderIconItem(HtmlTextWriter output);

		#endregion

		#region Public Properties

		public bool AltKey { 
			get { return this._AltKey; }
		}

		public override string CssClass {			
			get {
	            return this._CssClass;
			}
		}      

		public override string CssClassDown {
			get {
	            return this._CssClassDown;
			}
		}

		public override string CssClassOver {
			get {
	            return this._CssClassOver;
			}
		}
		
		public bool CtrlKey { 
			get { return this._CtrlKey; }
		}

		public override string Image {
			get {
	            return this._Image;
			}
		}

		public override string ImageDown {
			get {
	            return this._ImageDown;
			}
		}
		
		public override string ImageOver {
			get {
	            return this._ImageOver;
			}
		}

		public bool KeyboardAccessible {
			get { return this._KeyboardAccessible; }
		}
		
		public int KeyCode {
			get { return this._KeyCode; }
		}

		public override string LeftIcon {
			get {
	            return this._LeftIcon;
			}
		}

		public override string LeftIconDown {
			get {
	            return this._LeftIconDown;
			}
		}

		public override string LeftIconOver {
			get {
	            return this._LeftIconOver;
			}
		}
		
		public override string RightIcon {
			get {
	            return this._RightIcon;
			}
		}

		public override string RightIconDown {
			get {
	            return this._RightIconDown;
			}
		}
		
		public override string RightIconOver {
			get {
	            return this._RightIconOver;
			}
		}

		public bool ShiftKey {
			get { return this._ShiftKey; }
		}

		#endregion

		#region Public Methods

		/// <summary>
		/// An Image wins over icons, and icons win over plain CSS. An item with neither still gets
		/// the icon layout when its parent group reserves icon width and is vertical; in a
		/// horizontal group it is rendered with CSS.
		/// </summary>
		public void Render(HtmlTextWriter output)
		{	    
			if (this.Image != null)
				this.RenderImageItem(output);
            else if (this.LeftIcon != null || this.RightIcon != null)
				this.RenderIconItem(output);
			else if (this.ParentGroup.MaxLeftIconWidth > 0 || 
                     this.ParentGroup.MaxRightIconWidth > 0)
			{
				if (this.ParentGroup.Orientation == "vertical")
					this.RenderIconItem(output);
				else
					this.RenderCssItem(output);
			}
			else
				this.RenderCssItem(output);
		}

		/// <summary>
		/// Hidden items emit nothing, and neither do their subitems. The link text is
		/// SearchEngineLabel, else Alt, else the parent path plus Label, so only the Label case
		/// carries the path. An item with a URL but none of these writes an empty link.
		/// </summary>
		public void RenderForSearchEngine(HtmlTextWriter output, string parentItemDescription)
		{	 
			if (!this.IsVisible)
				return;
			
			string description = "";
			if (this.SearchEngineLabel != null)
				description = this.SearchEngineLabel;
			else if (this.Alt != null)
				description = this.Alt;
			else if (this.Label != null)
				description = parentItemDescription + this.Label;

			if (this.URL != null)
			{
				output.AddAttribute(HtmlTextWriterAttribute.Href, Menu.RedirectURL(Menu.BaseURL, this.URL)	);
				output.RenderBeginTag(HtmlTextWriterTag.A);		
				output.Write(description);
				output.RenderEndTag();
			}

			// CurrentRenderingLevel counts the remaining depth. It is lowered before descending
			// and restored afterward, so starting at 2 renders this item and its subitems but not
			// theirs. Only the first child MenuGroup is followed, and items without a URL still
			// pass the path on.
			Menu.CurrentRenderingLevel--;
			if (Menu.CurrentRenderingLevel != 0)
			{
  				foreach (XmlNode childNode in this.ItemNode.ChildNodes) 
				{
					if (Util.IsNodeMenuGroup(childNode))
					{
  						foreach (XmlNode grandchildNode in childNode.ChildNodes) 
						{
 							if (Util.IsNodeMenuItem(grandchildNode)) 
								new MenuItemDefault((XmlElement)grandchildNode, this.Menu.GetMenuGroupRenderBase(childNode as XmlElement), Menu).RenderForSearchEngine(output, description + " / ");
						}

						break;
					}
				}
			}
			Menu.CurrentRenderingLevel++;
		}

		#endregion

		#region Helpers

		/// <summary>
		/// Disabled items get an empty command, and ClientSideOnClick overrides everything else.
		/// With only a URL the browser navigates, and with only an ID the page posts back. With
		/// both, it posts back when the URL matches the current page and navigates otherwise. With
		/// neither, the result is empty.
		/// </summary>
		protected string generateClickCommand()
		{
			string eventCommand = "";
			string urlCommand = "";
			string redirectURL = "";

			if (this.IsDisabled) return "";

			if (this.ClientSideOnClick != null) {
				eventCommand = "aspnm_hideAllGroups();" + this.ClientSideOnClick;
				return eventCommand;
			}
			
			if (this.URL != null) {
				redirectURL = this.Menu.RedirectURL(Menu.BaseURL, this.URL);
				if (this.URLTarget != null)
					urlCommand = "aspnm_hideAllGroups();window.open('" + 
						redirectURL + "','" + this.URLTarget + "');";
				else
					urlCommand = "aspnm_hideAllGroups();document.location.href='" + 
						redirectURL + "';";
			}

			if (this.URL != null && this.ID == null)
				eventCommand = urlCommand;
			else if (this.URL == null && this.ID != null)
				eventCommand = this.Menu.Page.GetPostBackClientHyperlink(this.Menu, this.ID);
			else if (this.URL != null && this.ID != null) {
				if (this.Menu.IsEquivalentToCurrentURL(redirectURL))
					eventCommand = this.Menu.Page.GetPostBackClientHyperlink(this.Menu, this.ID);
				else
					eventCommand = urlCommand;
			}


			// Postback hyperlinks start with javascript:. Replace removes every occurrence of that
			// prefix so the call can sit inside a handler. With CausesValidation set, the call is
			// wrapped so it runs only when client validation is absent or passes.
			if (eventCommand.StartsWith("javascript:")) {
				eventCommand = eventCommand.Replace("javascript:", "");
				if (this.CausesValidation)
					eventCommand = "{aspnm_hideAllGroups(); if (typeof(Page_ClientValidate) != 'function' || Page_ClientValidate()) " + eventCommand + "}";
			}

			return eventCommand;
		}

		/// <summary>
		/// Always the script keyword null, so no collapse effect is emitted.
		/// </summary>
		protected string getCollapseEffect()
		{
			return "null";
		}
		
		/// <summary>
		/// A ExpandEffect attribute on the child MenuGroup, compared in lower case, takes
		/// precedence over the menu's ExpandEffect. Unknown attribute values and browsers without
		/// effect support give the keyword null. The item needs a child MenuGroup element whenever
		/// effects are supported. The result is a quoted filter string or null.
		/// </summary>
		protected string getExpandEffect()
		{
			string effect = "null";
			// EffectDuration is in milliseconds and becomes seconds written with an invariant
			// decimal point. For example, 750 becomes 0.75 whatever the server culture.
			string strEffectDuration = ((float)Menu.EffectDuration / 1000).ToString(NumberFormatInfo.InvariantInfo);
			if (Menu.isBrowserSupportingExpandEffects) { 
				if (Util.FindChildGroupNode(this.ItemNode).Attributes["ExpandEffect"] != null)
				{
					switch (Util.FindChildGroupNode(this.ItemNode).Attributes["ExpandEffect"].Value.ToLower()) {
						case "none":
							effect = "null";
							break;
						case "dissolve":
							effect = "'revealTrans(transition=12, duration=" + strEffectDuration + ")'";
							break;
						case "fade":
							effect = "'progid:DXImageTransform.Microsoft.Fade(overlap=1.0, duration=" + strEffectDuration + ")'";
							break;
						case "inset":
							effect = "'progid:DXImageTransform.Microsoft.Inset(duration=" + strEffectDuration + ")'";
							break;
						case "pixelate":
							effect = "'progid:DXImageTransform.Microsoft.Pixelate(maxsquare=15, duration=" + strEffectDuration + ")'"; 
							break;
						case "random":
							effect = "'revealTrans(transition=24, duration=" + strEffectDuration + ")'";
							break;
						case "squareiris":
							effect = "'revealTrans(transition=1, duration=" + strEffectDuration + ")'";
							break;
						case "stretchleftright":
							effect = "'progid:DXImageTransform.Microsoft.Stretch(duration=" + strEffectDuration + ")'";
							break;
						case "stretchtopdown":
							effect = "'revealTrans(transition=16, duration=" + strEffectDuration + ")'";
							break;
					}
				} else if (Menu.ExpandEffect != ASPnetMenuEffect.None) {
					switch (Menu.ExpandEffect) {
						case ASPnetMenuEffect.Dissolve:
							effect = "'revealTrans(transition=12, duration=" + strEffectDuration + ")'";
							break;
						case ASPnetMenuEffect.Fade:
							effect = "'progid:DXImageTransform.Microsoft.Fade(overlap=1.0, duration=" + strEffectDuration + ")'";
							break;
						case ASPnetMenuEffect.Inset:
							effect = "'progid:DXImageTransform.Microsoft.Inset(duration=" + strEffectDuration + ")'";
							break;
						case ASPnetMenuEffect.Pixelate:
							effect = "'progid:DXImageTransform.Microsoft.Pixelate(maxsquare=15, duration=" + strEffectDuration + ")'"; 
							break;
						case ASPnetMenuEffect.Random:
							effect = "'revealTrans(transition=24, duration=" + strEffectDuration + ")'";
							break;
						case ASPnetMenuEffect.SquareIris:
							effect = "'revealTrans(transition=1, duration=" + strEffectDuration + ")'";
							break;
						case ASPnetMenuEffect.StretchLeftRight:
							effect = "'progid:DXImageTransform.Microsoft.Stretch(duration=" + strEffectDuration + ")'";
							break;
						case ASPnetMenuEffect.StretchTopDown:
							effect = "'revealTrans(transition=16, duration=" + strEffectDuration + ")'";
							break;
					}
				}
			}

			return effect;
		}

		#endregion

		#region Implementation

		private string ActivePropertyValue(string selectedValue, string childSelectedValue, string defaultValue)
		{
			if (!this.Menu.HighlightSelectedPath)
				return defaultValue;

			if (this.itemIsSelected && (selectedValue != null))
				return selectedValue;

			if (this.itemOrItsChildIsSelected && (childSelectedValue != null))
				return childSelectedValue;

			return defaultValue;
		}

		/// <summary>
		/// Forced highlighting replaces the real selection when it is set. Each property takes its
		/// selected, child-selected or default value. Image and icon paths also pass through
		/// ResolveTilde; CSS classes do not.
		/// </summary>
		private void AssignAppearancePropertyValues()
		{
			if (Menu.ForceHighlightedItem != null) {
				this.itemIsSelected = this.IsForceHighlighted;
				this.itemOrItsChildIsSelected = (this.IsForceHighlighted || this.IsChildForceHighlighted);
			} else {
				this.itemIsSelected = this.IsSelected;
				this.itemOrItsChildIsSelected = (this.IsSelected || this.IsChildSelected);
			}

			_CssClass = this.ActivePropertyValue(this.SelectedCssClass, this.ChildSelectedCssClass, base.CssClass);
			_CssClassDown = this.ActivePropertyValue(this.SelectedCssClassDown, this.ChildSelectedCssClassDown, base.CssClassDown);
			_CssClassOver = this.ActivePropertyValue(this.SelectedCssClassOver, this.ChildSelectedCssClassOver, base.CssClassOver);
			_Image = Menu.ResolveTilde(this.ActivePropertyValue(this.SelectedImage, this.ChildSelectedImage, base.Image));
			_ImageDown = Menu.ResolveTilde(this.ActivePropertyValue(this.SelectedImageDown, this.ChildSelectedImageDown, base.ImageDown));
			_ImageOver = Menu.ResolveTilde(this.ActivePropertyValue(this.SelectedImageOver, this.ChildSelectedImageOver, base.ImageOver));
			_LeftIcon = Menu.ResolveTilde(this.ActivePropertyValue(this.SelectedLeftIcon, this.ChildSelectedLeftIcon, base.LeftIcon));
			_LeftIconDown = Menu.ResolveTilde(this.ActivePropertyValue(this.SelectedLeftIconDown, this.ChildSelectedLeftIconDown, base.LeftIconDown));
			_LeftIconOver = Menu.ResolveTilde(this.ActivePropertyValue(this.SelectedLeftIconOver, this.ChildSelectedLeftIconOver, base.LeftIconOver));
 			_RightIcon = Menu.ResolveTilde(this.ActivePropertyValue(this.SelectedRightIcon, this.ChildSelectedRightIcon, base.RightIcon));
			_RightIconDown = Menu.ResolveTilde(this.ActivePropertyValue(this.SelectedRightIconDown, this.ChildSelectedRightIconDown, base.RightIconDown));
 			_RightIconOver = Menu.ResolveTilde(this.ActivePropertyValue(this.SelectedRightIconOver, this.ChildSelectedRightIconOver, base.RightIconOver));
       }

		/// <summary>
		/// Registers only the hover and pressed variants, using the already resolved values, so
		/// appearance must be assigned first.
		/// </summary>
		private void AddPreloadImagesToImageList()
		{
			if (this.ImageOver != null)
				Menu.AddToImageList(this.ImageOver);
			if (this.ImageDown != null)
				Menu.AddToImageList(this.ImageDown);
			if (this.LeftIconOver != null)
				Menu.AddToImageList(this.LeftIconOver);
			if (this.LeftIconDown != null)
				Menu.AddToImageList(this.LeftIconDown);
			if (this.RightIconOver != null)
				Menu.AddToImageList(this.RightIconOver);
			if (this.RightIconDown != null)
				Menu.AddToImageList(this.RightIconDown);
		}

		/// <summary>
		/// Appends one entry per keyboard-accessible item, each followed by a comma. Example:
		/// Ctrl+S on an item whose client ID is m1 appends [83,false,true,false,'m1'],.
		/// </summary>
		private void AddKeyboardShortcutToList()
		{
			if (KeyboardAccessible) 
			{
				Menu.KeyboardShortcuts.Append("[");
				Menu.KeyboardShortcuts.Append(KeyCode.ToString());
				Menu.KeyboardShortcuts.Append(",");
				Menu.KeyboardShortcuts.Append(AltKey ? "true" : "false");
				Menu.KeyboardShortcuts.Append(",");
				Menu.KeyboardShortcuts.Append(CtrlKey ? "true" : "false");
				Menu.KeyboardShortcuts.Append(",");
				Menu.KeyboardShortcuts.Append(ShiftKey ? "true" : "false");
				Menu.KeyboardShortcuts.Append(",");
				Menu.KeyboardShortcuts.Append("'" + ClientSideID + "'" );
				Menu.KeyboardShortcuts.Append("]");
				Menu.KeyboardShortcuts.Append(",");
			}
		}

		private bool _KeyboardAccessible = false;
		/// <summary>
		/// -1 means no key was resolved.
		/// </summary>
		private int _KeyCode = -1;
		
		#region Keyboard Access 
		
		/// <summary>
		/// Only clickable items with a shortcut qualify. Spaces are removed, letters are
		/// upper-cased, and modifiers are stripped wherever they appear, so what is left names the
		/// key. Example: "ctrl + s" becomes CTRL+S, which sets Ctrl and leaves S, code 83. A
		/// modifier without a key, or an unknown name, leaves the item without a shortcut.
		/// </summary>
		private void AssignKeyboardAccessPropertyValues()
		{
			this._KeyboardAccessible = false;

			if (!this.IsClickable || base.KeyboardShortcut == null)
				return;

			string shortcutSetting = base.KeyboardShortcut.Replace(" ", "").ToUpper();

			if (shortcutSetting == "") 
				return;

			_AltKey = FindAndRemove("ALT+", ref shortcutSetting);
			_CtrlKey = FindAndRemove("CTRL+", ref shortcutSetting);
			_ShiftKey = FindAndRemove("SHIFT+", ref shortcutSetting);

			switch (shortcutSetting.Length)
			{
				case 0:
					// We only have ALT or CONTROL or SHIFT
					return;
				case 1:
					// Looking for a single character
					this._KeyCode = (int)(Char.ToUpper(shortcutSetting[0]));
					break;
				default:
					// Looking for a multi-character name (e.g. "F1")
					this._KeyCode = ResolveStringConstant(shortcutSetting);
					if (this.KeyCode == -1)
						return;
					break;
			}
			this._KeyboardAccessible = true;
		}

		/// <summary>
		/// Replaces every occurrence, not just the first, and reports whether any was found.
		/// </summary>
		private bool FindAndRemove(string small, ref string big)
		{
			if (big.IndexOf(small) >= 0)
			{
				big = big.Replace(small, "");
				return true;
			}
			else
				return false;
		}

		/// <summary>
		/// Accepts F1 to F12 only. Since 'p' is 112, F1 maps to 112 and F12 to 123; for example, F5
		/// gives 5 + 112 - 1 = 116. A non-number after F makes Convert throw, which is caught and
		/// leaves -1.
		/// </summary>
		private int ResolveStringConstant(string keyName)
		{
			if (keyName[0] != 'F')
				return -1;
			keyName = keyName.Substring(1);
			int fNumber = -1;
			try {
				fNumber = Convert.ToInt32(keyName);
			} catch {}
			if (fNumber < 1 || fNumber > 12)
				return -1;
			return fNumber + (int)'p' - 1;
		}
		
		#endregion

		#region Construction

		/// <summary>
		/// Order matters: the preload step reads the resolved appearance values, and the shortcut
		/// list reads KeyboardAccessible and KeyCode set by the keyboard step.
		/// </summary>
		public MenuItemRenderBase(XmlElement node, MenuGroup parentGroup, ASPnetMenu menu)
			: base(node, parentGroup, menu)
		{
			this.AssignAppearancePropertyValues();
			this.AssignKeyboardAccessPropertyValues();
			this.AddPreloadImagesToImageList();
			this.AddKeyboardShortcutToList();
		}
		
		#endregion

		#region Variables

		// These are needed for the ActivePropertyValue method. The values
		// are assigned in the AssignAppearancePropertyValues method.
		private bool itemIsSelected;
		private bool itemOrItsChildIsSelected;
		
		private bool _AltKey = false;
		private string _CssClass;

		private string _CssClassDown;
		
		private string _CssClassOver;

		private bool _CtrlKey = false;

		private string _Image;
		
		private string _ImageDown;

		private string _ImageOver;

		private string _LeftIcon;
		
		private string _LeftIconDown;

		private string _LeftIconOver;

		private string _RightIcon;
		
		private string _RightIconDown;

		private string _RightIconOver;

		private bool _ShiftKey = false;

		#endregion		

		#endregion
	}
}
