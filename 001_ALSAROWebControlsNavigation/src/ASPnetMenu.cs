/*
 * Renders a hierarchical menu, held as an XmlDocument of MenuData, MenuGroup and MenuItem
 * elements, inside a div, and chooses a group renderer and embedded client scripts by the
 * requesting browser. Settings sit in the Properties hashtable and travel in view state together
 * with the serialized XML. After data arrives from the MenuData file, LoadMenuData or view state,
 * InitMenuDataProperties copies root-element defaults and computes the start group and selection.
 * Selection and forced highlighting are attributes written on the elements along the ancestor
 * path, which renderers read back. OnPreRender settles the start group and selection;
 * RenderContents detects the browser, assigns client IDs, renders groups and writes scripts.
 */
namespace ALSARO.WebControls.Navigation  {
	using System;
	using System.ComponentModel;
	using System.ComponentModel.Design;
	using System.Collections;
	using System.Collections.Specialized;
	using System.Web;
	using System.Web.UI;
	using System.Web.UI.WebControls;
	using System.Reflection;
	using System.Text;
	using System.Xml;
	using System.IO;
	using System.Drawing;

	/// <summary>
	/// Designer metadata for the control. The LicenseProvider attribute names the provider that
	/// LicenseManager.Validate consults in the constructor, and the bitmap is looked up as an
	/// embedded resource by its full name.
	/// </summary>
	[ ToolboxData("<{0}:ASPnetMenu runat=server></{0}:ASPnetMenu>"),
	    DefaultProperty("MenuData"),
	    DefaultEvent("MenuItemSelected"),
	    ToolboxBitmap(typeof(ASPnetMenu), "ALSARO.WebControls.Navigation.ASPnetMenu.bmp"),
	    LicenseProvider(typeof(ALSARO.Licensing.LicenseProvider))
	]
	public sealed class ASPnetMenu : WebControl, IPostBackEventHandler
	{
		//--------------------------------
		// Type Members
		//--------------------------------
		public delegate void MenuItemSelectedEvent(object sender, MenuItemSelectedEventArgs e);

        /// <summary>
        /// Granted by LicenseManager.Validate in the constructor and released in Dispose, which
        /// nulls it so a second Dispose call does not dispose it again.
        /// </summary>
        private System.ComponentModel.License license = null;


		//--------------------------------
		// Internal Instance Members
		//--------------------------------
		internal int CurrentRenderingLevel = 0;
		/// <summary>
		/// The whole menu tree. It stays null until the MenuData setter, LoadMenuData,
		/// LoadViewState or the TopGroup getter creates it. Selection, highlight and ClientSideID
		/// attributes are written straight into this document, so they also appear in SaveMenuData
		/// output and in view state.
		/// </summary>
		internal XmlDocument MenuDataDoc;
		/// <summary>
		/// Browser flags are assigned only by DetermineBrowserCapabilities at the start of
		/// RenderContents; until then they all hold false. Renderers and script writers read them
		/// afterwards.
		/// </summary>
		internal bool isBrowserIE4Plus;
		internal bool isBrowserIE4;
		internal bool isBrowserMacIE;
		internal bool isBrowserWinIE5point5Plus;
		internal bool isBrowserOpera;
		internal bool isBrowserMozilla;
		internal bool isBrowserSafari;
		internal bool isBrowserKonqueror;
		internal bool isBrowserDownLevel;
		/// <summary>
		/// Always the negation of isBrowserDownLevel. It must be assigned before the shadow and
		/// select-hiding checks, because those read it.
		/// </summary>
		internal bool isBrowserUpLevel;
		internal bool isBrowserSupportingShadows;
		internal bool isBrowserSupportingExpandEffects;
		internal bool isBrowserSupportingOverlayWindowedElements;
		internal bool isBrowserSupportingHidingSelectElements;
		internal bool isBrowserSupportingContextMenus;
		internal bool isBrowserSearchEngine;
		/// <summary>
		/// Holds comma-terminated entries appended during rendering. The script writers strip the
		/// trailing comma and splice the list into the client aspnm_accessKeys array, and they
		/// write nothing when it is empty.
		/// </summary>
		internal StringBuilder KeyboardShortcuts = new StringBuilder();
		/// <summary>
		/// When true, RenderContents calls Page.Validate after all menu output has been written.
		/// </summary>
		internal bool PerformPageValidate = false;
		/// <summary>
		/// When true, the embedded defaultStyle.css is written as a style block after the menu
		/// markup, on both the up-level and the down-level paths.
		/// </summary>
		internal bool useDefaultStyle = false;
		/// <summary>
		/// Backing store for nearly every public setting. A missing key means the property returns
		/// its default, and enum values are stored as int. The table is saved whole in view state
		/// and replaced whole by LoadViewState.
		/// </summary>
		internal Hashtable Properties = new Hashtable();
		/// <summary>
		/// The item ID received by the last RaisePostBackEvent call on this instance.
		/// </summary>
		internal string PostBackItemID;

		//--------------------------------
		// Private Instance Members
		//--------------------------------
		private int groupCount = 0;
		/// <summary>
		/// Running counters for the numeric suffixes of ClientSideID values. Nothing resets them
		/// within an instance, so numbering continues across calls to AddClientSideIDs.
		/// </summary>
		private int itemCount  = 0;
		internal int PictureCount = 0;
		/// <summary>
		/// Distinct image URLs registered through AddToImageList. RenderRolloverImages writes them
		/// as zero-size images, so the browser fetches them with the page.
		/// </summary>
		private ArrayList ImageList = new ArrayList();
	 		
		/// <summary>
		/// The group element that rendering starts from. It is recomputed by the RenderStartGroupID
		/// setter, by InitMenuDataProperties and by OnPreRender.
		/// </summary>
		internal XmlElement StartGroupNode = null;
		/// <summary>
		/// The first MenuGroup under the MenuData root. Client-ID clearing, ID lookups and
		/// selection attribute updates all start from here.
		/// </summary>
		public  XmlElement TopGroupNode;
		/// <summary>
		/// Cached result of the last selection update; it is rebuilt as a fresh MenuItem wrapper
		/// each time.
		/// </summary>
		private MenuItem selectedItem = null;
		/// <summary>
		/// Set once SelectedItem is assigned explicitly. From then on UpdateSelectedItem keeps the
		/// assigned item instead of recomputing it from the request.
		/// </summary>
		private bool selectedItemSet = false;
		/// <summary>
		/// Lets OnPreRender skip its own selection update when the SelectedItem getter has already
		/// run one during this request.
		/// </summary>
		private bool selectedItemUpdated = false;
		private MenuItem forceHighlightedItem = null;

		/// <summary>
		/// Search state for FindCurrentMenuItem. bestMatchQueryParamsMatched is -1 while there is
		/// no partial match, or after an exact query match; bestMatchQueryIdentical stops the
		/// search early.
		/// </summary>
		private XmlNode bestMatchItemNode = null;
		private bool bestMatchQueryIdentical = false;
		private int bestMatchQueryParamsMatched = -1;

		//--------------------------------
		// Events
		//--------------------------------

		[Category("Menu Events"), 
		 Description("Fires after a menu item is selected.")]
		public event MenuItemSelectedEvent MenuItemSelected;		

		
		/// <summary>
		/// Backing delegate for MenuStructureCreated. It is invoked after the MenuData setter or
		/// LoadMenuData has parsed a new structure, and LoadViewState reaches it through
		/// LoadMenuData on postbacks.
		/// </summary>
		private EventHandler menuStructureCreatedEventHandler;

		///<summary>
		/// Fires after a new menu structure is created. Can be handled to 
		/// programmatically customize MenuData information.
		///</summary>
		public event EventHandler MenuStructureCreated
		{
			add    { menuStructureCreatedEventHandler += value; }
			remove { menuStructureCreatedEventHandler -= value; }
		}		


		//--------------------------------
		// Public Properties
		//--------------------------------

		public MenuGroups Groups; // Can be used to access menu groups by their unique IDs.

		///<summary>
		/// Gets or sets the force highlighted MenuItem.
		///</summary>
		[Category("MenuData"), 
		 Description("Gets or sets the force highlighted MenuItem.")]
		public MenuItem ForceHighlightedItem 
		{ 
			get { return forceHighlightedItem; }
			set 
			{ 
				// An item from another menu is rejected because its node lives in a different
				// XmlDocument. A null value is allowed and clears the force-highlight attributes
				// across the tree.
				if(value != null)
				{
					if(value.Menu != this)
						throw new Exception("Menu's ForceHighlightedItem cannot be set to a MenuItem belonging to another menu instance.");
				}
			
				forceHighlightedItem = value;
				// Rewrites the IsForceHighlighted and IsChildForceHighlighted attributes so the
				// renderers see the new item immediately.
				SetForceHighlightedAttributes(value == null ? null : value.ItemNode);
			}
		}

		///<summary>
		/// Gets the ID of ForceHighlightedItem or sets the ForceHighlightedItem by its ID.
		///</summary>
		[Category("MenuData"), 
		 Description("Gets the ID of ForceHighlightedItem or sets the ForceHighlightedItem by its ID.")]
		public string ForceHighlightedItemID 
		{ 
			get { return ForceHighlightedItem==null ? null : ForceHighlightedItem.ID; } 
			set 
			{
				// GetMenuItemByID searches the whole tree from TopGroupNode. A null or unknown ID
				// finds nothing and throws.
				MenuItem item = GetMenuItemByID(value);
				if(item == null)
					throw new Exception("MenuItem with specified ID not found.");
				ForceHighlightedItem = item;			
			}
		}

		///<summary>
		/// Gets or sets the currently selected MenuItem.
		///</summary>
		[Category("MenuData"), 
		 Description("Gets or sets the currently selected MenuItem.")]
		public MenuItem SelectedItem 
		{ 
			get 
			{ 
				// Unless an item was assigned explicitly, the selection is recomputed from the
				// current request on every read, from the postback target or from URL matching.
				UpdateSelectedItem();
				return selectedItem; 
			}
			set 
			{ 
				if(value != null)
				{
					if(value.Menu != this)
						throw new Exception("Menu's SelectedItem cannot be set to a MenuItem belonging to another menu instance.");
					
					// When the item has a URL whose resolved form (BaseURL prefix and ~ applied)
					// is not equivalent to the current request, the browser is redirected there.
					// Response.Redirect ends the request by default, so the assignment below runs
					// only when no redirect is needed.
					if(value.URL != null && !IsEquivalentToCurrentURL(MenuItemRedirectURL(value.ItemNode)))
						Context.Response.Redirect( MenuItemRedirectURL(value.ItemNode) );
				}
			
				// Marked as explicitly set after the attributes are written, so later reads of
				// SelectedItem return this item and not a request-derived one.
				SetSelectedItem(value);
				selectedItemSet = true;
			}
		}

		///<summary>
		/// Gets the ID of SelectedItem or sets the SelectedItem by its ID.
		///</summary>
		[Category("MenuData"), 
		 Description("Gets the ID of SelectedItem or sets the SelectedItem by its ID.")]
		public string SelectedItemID 
		{ 
			get { return SelectedItem==null ? null : SelectedItem.ID; } 
			set 
			{
				// Same lookup rule as ForceHighlightedItemID; assigning through SelectedItem may
				// redirect.
				MenuItem item = GetMenuItemByID(value);
				if(item == null)
					throw new Exception("MenuItem with specified ID not found.");
				SelectedItem = item;			
			}
		}

		///<summary>
		/// Gets a handle to the menu's root group.
		///</summary>
		public MenuGroup TopGroup 
		{ 
			get 
			{
				// Lazily creates a minimal tree, so items can be added in code without any XML
				// file. InitMenuDataProperties is not run here.
				if(MenuDataDoc == null)
				{
					MenuDataDoc = new XmlDocument();
					MenuDataDoc.InnerXml = "<MenuData><MenuGroup></MenuGroup></MenuData>";

					// ChildNodes[0] is the MenuData element and its first child is the empty
					// MenuGroup just parsed.
					TopGroupNode = (XmlElement)MenuDataDoc.ChildNodes[0].ChildNodes[0];
				}

				// Each read returns a new wrapper over the same group element.
				return new MenuGroup(TopGroupNode, this); 
			} 
		}

		///<summary>
		/// Alignment.
		///</summary>
		[Category("Advanced Positioning"), 
		 Description("Use this property to align the menu to a specific corner of the page.")]
		public ASPnetMenuAlignment Alignment 
		{
			get 
			{ 
				// Enum settings are stored as int and unboxed back to the enum on read; an absent
				// key yields None.
				if(!Properties.ContainsKey("Alignment"))
					return ASPnetMenuAlignment.None;
				return (ASPnetMenuAlignment)Properties["Alignment"];
			}
			set 
			{ 
				Properties["Alignment"] = (int)value; 
			}
		}

		///<summary>
		/// If specified, this value will be used as the prefix for all MenuItem URL attributes.
		///</summary>
		[Category("MenuData"), 
		 Description("If specified, this value will be used as the prefix for all MenuItem URL attributes")]
		public string BaseURL 
		{
			get 
			{ 
				// Null means no prefix. RedirectURL then uses item URLs as written.
				if(!Properties.ContainsKey("BaseURL"))
					return null;
				return (string)Properties["BaseURL"];
			}
			set 
			{ 
				// InitMenuDataProperties copies the root element's BaseURL attribute only while
				// this is still null, so a value set before the data is loaded wins over the XML.
				Properties["BaseURL"] = value; 
			}
		}

		/// <summary>
		/// Set to true to cause validation errors anywhere on the page to prevent selecting
		/// an item.
		/// </summary>
		[Category("Behavior"), 
		 Description("Whether the menu causes validation to fire. You can override this property using the CausesValidation attribute for individual menu items.")]
		public bool CausesValidation
		{
			get
			{ 
				// Read by item-level logic elsewhere; an unset value means no validation.
				if(!Properties.ContainsKey("CausesValidation"))
					return false;
				return (bool)Properties["CausesValidation"];
			}
			set
			{ 
				Properties["CausesValidation"] = value; 
			}
		}

		///<summary>
		/// Specifies the directory for client scripts.
		///</summary>
		[Category("Menu Structure"), 
		 Description("Directory where all ASP.NET Menu client scripts are stored. ")]
		public string ClientScriptLocation		
		{
			get 
			{ 
				// getCoreScript appends "IE4core.js" or "NN6core.js" directly to this value, so it
				// needs a trailing slash. For example, "/scripts/" produces "/scripts/IE4core.js",
				// and the file must exist at the mapped path.
				if(!Properties.ContainsKey("ClientScriptLocation"))
					return null;
				return (string)Properties["ClientScriptLocation"];
			}
			set 
			{ 
				Properties["ClientScriptLocation"] = value; 
			}
		}

		///<summary>
		/// Specifies the unique ID of the control for context menus.
		///</summary>
		[Category("Advanced Positioning"), 
		 Description("Client-side ID of the control for which this context menu will be used.")]
		public string ContextControlID
		{
			get 
			{ 
				// On a context menu this decides the registration: with an ID the menu is attached
				// to that element, and without one it becomes the page's main context menu.
				if(!Properties.ContainsKey("ContextControlID"))
					return null;
				return (string)Properties["ContextControlID"];
			}
			set 
			{ 
				Properties["ContextControlID"] = value; 
			}
		}

		///<summary>
		/// ChildSelectedCssClass Default
		///</summary>
		[Category("MenuData"), 
		 Description("Default CSS class to be used for menu groups whose descendent item is selected.")]
		public string DefaultGroupChildSelectedCssClass 
		{
			get 
			{ 
				// The Default* CSS class settings all follow one pattern. Null when unset, and
				// filled from the same-named MenuData root attribute only while still null.
				if(!Properties.ContainsKey("DefaultGroupChildSelectedCssClass"))
					return null;
				return (string)Properties["DefaultGroupChildSelectedCssClass"];
			}
			set 
			{ 
				Properties["DefaultGroupChildSelectedCssClass"] = value; 
			}
		}

		///<summary>
		/// GroupCssClass Default
		///</summary>
		[Category("MenuData"), 
		 Description("Default CSS class to be used for all menu groups.")]
		public string DefaultGroupCssClass  
		{
			get 
			{ 
				if(!Properties.ContainsKey("DefaultGroupCssClass"))
					return null;
				return (string)Properties["DefaultGroupCssClass"];
			}
			set 
			{ 
				Properties["DefaultGroupCssClass"] = value; 
			}
		}

		///<summary>
		/// SelectedCssClass Default
		///</summary>
		[Category("MenuData"), 
		 Description("Default CSS class to be used for the menu group which contains a selected item.")]
		public string DefaultGroupSelectedCssClass 
		{
			get 
			{ 
				if(!Properties.ContainsKey("DefaultGroupSelectedCssClass"))
					return null;
				return (string)Properties["DefaultGroupSelectedCssClass"];
			}
			set 
			{ 
				Properties["DefaultGroupSelectedCssClass"] = value; 
			}
		}

		///<summary>
		/// ChildExpandedCssClass Default
		///</summary>
		[Category("MenuData"), 
		 Description("Default CSS class to be used for menu items when the mouse is over their descendent subgroup.")]
		public string DefaultItemChildExpandedCssClass 
		{
			get 
			{ 
				if(!Properties.ContainsKey("DefaultItemChildExpandedCssClass"))
					return null;
				return (string)Properties["DefaultItemChildExpandedCssClass"];
			}
			set 
			{ 
				Properties["DefaultItemChildExpandedCssClass"] = value; 
			}
		}

		///<summary>
		/// ChildSelectedCssClass Default
		///</summary>
		[Category("MenuData"), 
		 Description("Default CSS class to be used for menu items whose descendent item is selected.")]
		public string DefaultItemChildSelectedCssClass 
		{
			get 
			{ 
				if(!Properties.ContainsKey("DefaultItemChildSelectedCssClass"))
					return null;
				return (string)Properties["DefaultItemChildSelectedCssClass"];
			}
			set 
			{ 
				Properties["DefaultItemChildSelectedCssClass"] = value; 
			}
		}

		///<summary>
		/// ChildSelectedCssClassDown Default
		///</summary>
		[Category("MenuData"), 
		 Description("Default CSS class to be used on mouse down for menu items whose descendent item is selected.")]
		public string DefaultItemChildSelectedCssClassDown 
		{
			get 
			{ 
				if(!Properties.ContainsKey("DefaultItemChildSelectedCssClassDown"))
					return null;
				return (string)Properties["DefaultItemChildSelectedCssClassDown"];
			}
			set 
			{ 
				Properties["DefaultItemChildSelectedCssClassDown"] = value; 
			}
		}

		///<summary>
		/// ChildSelectedCssClassOver Default
		///</summary>
		[Category("MenuData"), 
		 Description("Default CSS class to be used on mouse over for menu items whose descendent item is selected.")]
		public string DefaultItemChildSelectedCssClassOver 
		{
			get 
			{ 
				if(!Properties.ContainsKey("DefaultItemChildSelectedCssClassOver"))
					return null;
				return (string)Properties["DefaultItemChildSelectedCssClassOver"];
			}
			set 
			{ 
				Properties["DefaultItemChildSelectedCssClassOver"] = value; 
			}
		}

		///<summary>
		/// MenuItemCssClass Default
		///</summary>
		[Category("MenuData"), 
		 Description("Default CSS class to be used for all menu items.")]
		public string DefaultItemCssClass 
		{
			get 
			{ 
				if(!Properties.ContainsKey("DefaultItemCssClass"))
					return null;
				return (string)Properties["DefaultItemCssClass"];
			}
			set 
			{ 
				Properties["DefaultItemCssClass"] = value; 
			}
		}

		///<summary>
		/// MenuItemCssClassDown Default
		///</summary>
		[Category("MenuData"), 
		 Description("Default CSS class to be used for all menu items on mouse down.")]
		public string DefaultItemCssClassDown 
		{
			get 
			{ 
				if(!Properties.ContainsKey("DefaultItemCssClassDown"))
					return null;
				return (string)Properties["DefaultItemCssClassDown"];
			}
			set 
			{ 
				Properties["DefaultItemCssClassDown"] = value; 
			}
		}

		///<summary>
		/// MenuItemCssClassOver Default
		///</summary>
		[Category("MenuData"), 
		 Description("Default CSS class to be used for all menu items on mouse over.")]
		public string DefaultItemCssClassOver 
		{
			get 
			{ 
				if(!Properties.ContainsKey("DefaultItemCssClassOver"))
					return null;
				return (string)Properties["DefaultItemCssClassOver"];
			}
			set 
			{ 
				Properties["DefaultItemCssClassOver"] = value; 
			}
		}

		///<summary>
		/// SelectedCssClass Default
		///</summary>
		[Category("MenuData"), 
		 Description("Default CSS class to be used for the selected menu item.")]
		public string DefaultItemSelectedCssClass 
		{
			get 
			{ 
				if(!Properties.ContainsKey("DefaultItemSelectedCssClass"))
					return null;
				return (string)Properties["DefaultItemSelectedCssClass"];
			}
			set 
			{ 
				Properties["DefaultItemSelectedCssClass"] = value; 
			}
		}

		///<summary>
		/// SelectedCssClassDown Default
		///</summary>
		[Category("MenuData"), 
		 Description("Default CSS class to be used on mouse down for the selected menu item.")]
		public string DefaultItemSelectedCssClassDown 
		{
			get 
			{ 
				if(!Properties.ContainsKey("DefaultItemSelectedCssClassDown"))
					return null;
				return (string)Properties["DefaultItemSelectedCssClassDown"];
			}
			set 
			{ 
				Properties["DefaultItemSelectedCssClassDown"] = value; 
			}
		}

		///<summary>
		/// SelectedCssClassOver Default
		///</summary>
		[Category("MenuData"), 
		 Description("Default CSS class to be used on mouse over for the selected menu item.")]
		public string DefaultItemSelectedCssClassOver 
		{
			get 
			{ 
				if(!Properties.ContainsKey("DefaultItemSelectedCssClassOver"))
					return null;
				return (string)Properties["DefaultItemSelectedCssClassOver"];
			}
			set 
			{ 
				Properties["DefaultItemSelectedCssClassOver"] = value; 
			}
		}

		///<summary>
		/// ItemSpacing Default
		///</summary>
		[Category("MenuData"), 
		 Description("Default item spacing to be used for all menu groups.")]
		public int DefaultItemSpacing 
		{
			get 
			{ 
				// Unlike the string defaults, InitMenuDataProperties overwrites this from the
				// root's DefaultItemSpacing attribute whenever that attribute is present, using
				// Int32.Parse, so a non-integer attribute value throws a FormatException.
				if(!Properties.ContainsKey("DefaultItemSpacing"))
					return 0;
				return (int)Properties["DefaultItemSpacing"];
			}
			set 
			{ 
				Properties["DefaultItemSpacing"] = value; 
			}
		}

			///<summary>
			/// Target.
			///</summary>
			[Category("MenuData"), 
			Description("Default target frame.")]
			public string DefaultTarget
			{
				get 
				{ 
					// Null when unset. InitMenuDataProperties fills it from the DefaultTarget root
					// attribute only while still null.
					if(!Properties.ContainsKey("DefaultTarget"))
						return null;
					return (string)Properties["DefaultTarget"];
				}
				set 
				{ 
					Properties["DefaultTarget"] = value; 
				}
			}

		///<summary>
		/// File containing down-level menu code to be sent to down-level clients.
		///</summary>
		[Category("Menu Structure"), 
		 Description("File containing the content to be sent to down-level browsers. If specified, it will override the default down-level rendering.")]
		public string DownLevelIncludeFile
		{
			get 
			{ 
				// When set and the browser is classified as down-level, RenderContents writes this
				// file's contents in place of all menu markup.
				if(!Properties.ContainsKey("DownLevelIncludeFile"))
					return null;
				return (string)Properties["DownLevelIncludeFile"];
			}
			set 
			{ 
				Properties["DownLevelIncludeFile"] = value; 
			}
		}
	
		///<summary>
		/// Effect duration.
		///</summary>
		[Category("Expand/Collapse"), 
		 Description("Effect duration in milliseconds."), 
		 DefaultValue(250)]
		public int EffectDuration
		{
			get 
			{ 
				// Milliseconds; 250 when unset, matching the DefaultValue attribute.
				if(!Properties.ContainsKey("EffectDuration"))
					return 250;
				return (int)Properties["EffectDuration"];
			}
			set 
			{ 
				Properties["EffectDuration"] = value; 
			}
		}

		///<summary>
		/// Expand delay.
		///</summary>
		[Category("Expand/Collapse"), 
		 Description("Number of milliseconds before a subgroup is expanded. Recommended value for comfortable menu navigation is 250.")]
		public int ExpandDelay
		{
			get 
			{ 
				// Milliseconds before a subgroup expands; 0 when unset.
				if(!Properties.ContainsKey("ExpandDelay"))
					return 0;
				return (int)Properties["ExpandDelay"];
			}
			set 
			{ 
				Properties["ExpandDelay"] = value; 
			}
		}
	
		///<summary>
		/// Expand effect type.
		///</summary>
		[Category("Expand/Collapse"), 
		 Description("Transition effect used for group expand.")]
		public ASPnetMenuEffect ExpandEffect
		{
			get 
			{ 
				if(!Properties.ContainsKey("ExpandEffect"))
					return ASPnetMenuEffect.None;
				return (ASPnetMenuEffect)Properties["ExpandEffect"];
			}
			set 
			{ 
				Properties["ExpandEffect"] = (int)value; 
			}
		}
		
		///<summary>
		/// Floating alignment.
		///</summary>
		[Category("Advanced Positioning"), 
		 Description("Use this property to create floating menus.")]
		public ASPnetMenuAlignment FloatingAlignment
		{
			get 
			{ 
				// Anything other than None makes Render hide the div initially and makes the
				// script writers emit the float script.
				if(!Properties.ContainsKey("FloatingAlignment"))
					return ASPnetMenuAlignment.None;
				return (ASPnetMenuAlignment)Properties["FloatingAlignment"];
			}
			set 
			{ 
				Properties["FloatingAlignment"] = (int)value; 
			}
		}
		
		///<summary>
		/// Horizontal offset.
		///</summary>
		[Category("Advanced Positioning"), 
		 Description("Horizontal offset from the window corner specified in the FloatingAlignment property.")]
		public int FloatingOffsetX
		{
			get 
			{ 
				// Inserted into the float script in place of its _floating_offsetX placeholder;
				// FloatingOffsetY works the same way.
				if(!Properties.ContainsKey("FloatingOffsetX"))
					return 0;
				return (int)Properties["FloatingOffsetX"];
			}
			set 
			{ 
				Properties["FloatingOffsetX"] = value; 
			}
		}

		///<summary>
		/// Vertical offset.
		///</summary>
		[Category("Advanced Positioning"), 
		 Description("Vertical offset from the window corner specified in the FloatingAlignment property.")]
		public int FloatingOffsetY
		{
			get 
			{ 
				if(!Properties.ContainsKey("FloatingOffsetY"))
					return 0;
				return (int)Properties["FloatingOffsetY"];
			}
			set 
			{ 
				Properties["FloatingOffsetY"] = value; 
			}
		}

		///<summary>
		/// Hide select elements in IE4 when the group is expanded.
		///</summary>
		[Category("Expand/Collapse"), 
		 Description("Whether to hide HTML <select> elements on group expand."), 
		 DefaultValue(true), 
		 Browsable(true)]
		public bool HideSelectElements
		{
			get 
			{ 
				// This is only a request. ShouldHideSelectElements also requires browser support
				// and returns false when overlaying is in effect.
				if(!Properties.ContainsKey("HideSelectElements"))
					return true;
				return (bool)Properties["HideSelectElements"];
			}
			set 
			{ 
				Properties["HideSelectElements"] = value; 
			}
		}

		///<summary>
		/// Whether to keep the item highlighted when its descendent group is expanded.
		///</summary>
		[Category("Expand/Collapse"), 
		 Description("Whether to retain the MouseOver look for a menu item when the mouse is over its subgroup."), 
		 DefaultValue(true), 
		 Browsable(true)]
		public bool HighlightExpandedPath
		{
			get 
			{ 
				// A false value is applied only on the IE script path, by rewriting the
				// aspnm_highlightExpanded flag in the core variables.
				if(!Properties.ContainsKey("HighlightExpandedPath"))
					return true;
				return (bool)Properties["HighlightExpandedPath"];
			}
			set 
			{ 
				Properties["HighlightExpandedPath"] = value; 
			}
		}

		///<summary>
		/// Whether to highlight the path to the selected MenuItem.
		///</summary>
		[Category("MenuData"), 
		 Description("Whether to apply Selected and ChildSelected highlights to appropriate menu items and groups."), 
		 DefaultValue(true), 
		 Browsable(true)]
		public bool HighlightSelectedPath
		{
			get 
			{ 
				if(!Properties.ContainsKey("HighlightSelectedPath"))
					return true;
				return (bool)Properties["HighlightSelectedPath"];
			}
			set 
			{ 
				Properties["HighlightSelectedPath"] = value; 
			}
		}

		///<summary>
		/// Images base URL.
		///</summary>
		[Category("MenuData"), 
		 Description("If specified, this value will be used as the prefix for all MenuItem Image attributes.")]
		public string ImagesBaseURL 
		{
			get 
			{ 
				if(!Properties.ContainsKey("ImagesBaseURL"))
					return null;
				return (string)Properties["ImagesBaseURL"];
			}
			set 
			{ 
				Properties["ImagesBaseURL"] = value; 
			}
		}

		///<summary>
		/// Whether this is a context menu.
		///</summary>
		[Category("Advanced Positioning"), 
		 Description("Whether this is a context menu.")]
		public bool IsContextMenu
		{
			get
			{ 
				// Render hides the div initially for a context menu. ShouldBeContextMenu
				// additionally requires browser support before any context script is written.
				if(!Properties.ContainsKey("IsContextMenu"))
					return false;
				return (bool)Properties["IsContextMenu"];
			}
			set
			{ 
				Properties["IsContextMenu"] = value; 
			}
		}

		///<summary>
		/// Make the menu dragable.
		///</summary>
		[Category("Advanced Positioning"), 
		 Description("To make the menu movable, you must specify at least one 'Grip' item in the MenuData XML file, as well as use initial absolute positioning.")]
		public bool IsMovable
		{
			get 
			{ 
				// The move script is written at most once per page, keyed by aspnm_menu_move.
				if(!Properties.ContainsKey("IsMovable"))
					return false;
				return (bool)Properties["IsMovable"];
			}
			set 
			{ 
				Properties["IsMovable"] = value; 
			}
		}

		///<summary>
		/// Path to an XML file containing MenuData.
		///</summary>
		[Category("Menu Structure"), 
		 Editor(typeof(System.Web.UI.Design.XmlUrlEditor), typeof(System.Drawing.Design.UITypeEditor)), 
		 Description("Path to the XML file containing the menu structure.")]
		public string MenuData
		{
			get 
			{ 
				if(!Properties.ContainsKey("MenuData"))
					return null;
				// This returns only the stored path; the parsed tree lives in MenuDataDoc.
				return (string)Properties["MenuData"]; 
			}
			set 
			{ 
				Properties["MenuData"] = value; 

				// The file is read only when an HttpContext is available; otherwise only the path
				// is stored.
				if(Context != null)
				{
					MenuDataDoc = new XmlDocument();
                    // A null XmlResolver stops the parser from fetching external resources such as
                    // DTDs or external entities referenced by the file.
                    MenuDataDoc.XmlResolver = null;
					// MapPath turns the virtual path into a disk path; a missing file or malformed
					// XML throws here.
					MenuDataDoc.Load(Context.Server.MapPath(value));

					// Defaults, groups, start group and selection must be initialized from the new
					// tree before handlers of MenuStructureCreated run, so that they see a
					// consistent menu.
					InitMenuDataProperties();

					if(menuStructureCreatedEventHandler != null)
						menuStructureCreatedEventHandler(this, EventArgs.Empty);
				}
			}
		}

		///<summary>
		/// Style.
		///</summary>
		[Category("Menu Structure"), 
		 Description("Drawing style.")]
		public ASPnetMenuStyle MenuStyle
		{
			get 
			{ 
				// ClassicHorizontal when unset. AdjustGroupOrientation uses the style to orient
				// the start group.
				if(!Properties.ContainsKey("MenuStyle"))
					return ASPnetMenuStyle.ClassicHorizontal;
				return (ASPnetMenuStyle)Properties["MenuStyle"];
			}
			set 
			{ 
				Properties["MenuStyle"] = (int)value; 
			}
		}

		///<summary>
		/// Horizontal offset.
		///</summary>
		[Category("Advanced Positioning"), 
		 Description("Horizontal offset from the window corner specified in the Alignment property.")]
		public int OffsetX 
		{
			get 
			{ 
				// Used only by the alignment script together with Alignment; OffsetY works the
				// same way.
				if(!Properties.ContainsKey("OffsetX"))
					return 0;
				return (int)Properties["OffsetX"];
			}
			set 
			{ 
				Properties["OffsetX"] = value; 
			}
		}
	
		///<summary>
		/// Vertical offset.
		///</summary>
		[Category("Advanced Positioning"), 
		 Description("Vertical offset from the window corner specified in the Alignment property.")]
		public int OffsetY 
		{
			get 
			{ 
				if(!Properties.ContainsKey("OffsetY"))
					return 0;
				return (int)Properties["OffsetY"];
			}
			set 
			{ 
				Properties["OffsetY"] = value; 
			}
		}

		///<summary>
		/// Overlay windowed elements in IE5.5+ on group expand.
		///</summary>
		[Category("Expand/Collapse"), 
		 Description("Whether to partially overlay windowed controls such as HTML <select> elements on group expand."), 
		 DefaultValue(false), 
		 Browsable(true)]
		public bool OverlayWindowedElements
		{
			get 
			{ 
				// Takes effect only on Windows IE 5.5 or later; see ShouldOverlayWindowedElements.
				if(!Properties.ContainsKey("OverlayWindowedElements"))
					return false;
				return (bool)Properties["OverlayWindowedElements"];
			}
			set 
			{ 
				Properties["OverlayWindowedElements"] = value; 
			}
		}

		///<summary>
		/// Maximum nesting depth of menu groups.
		///</summary>
		[Category("Menu Structure"), 
		 Description("Maximum nesting depth of menu groups. Zero (default) indicates no limit.")]
		public int RenderDrillDownDepth 
		{
			get 
			{ 
				// Zero, the default, means no depth limit; RenderSubMenuContents explains the
				// countdown.
				if(!Properties.ContainsKey("RenderDrillDownDepth"))
					return 0;
				return (int)Properties["RenderDrillDownDepth"];
			}
			set 
			{ 
				Properties["RenderDrillDownDepth"] = value; 
			}
		}

		///<summary>
		/// Determines whether search engine clients should receive a special easy-to-index section.
		///</summary>
		[Category("Menu Structure"), 
		 Description("Whether to include a special easy-to-index section when the client is a search engine."), 
		 DefaultValue(true), 
		 Browsable(true)]
		public bool RenderSearchEngineStructure
		{
			get 
			{ 
				// True when unset. A search engine client then also receives a noscript block of
				// item links.
				if(!Properties.ContainsKey("RenderSearchEngineStructure"))
					return true;
				return (bool)Properties["RenderSearchEngineStructure"];
			}
			set 
			{ 
				Properties["RenderSearchEngineStructure"] = value; 
			}
		}

		///<summary>
		/// ID of the group from which to start rendering the menu. Uses the top group by default.
		///</summary>
		[Category("Menu Structure"), 
		 Description("ID of the menu group from which the menu hierarchy should be rendered.  null (default) indicates top group.")]
		public string RenderStartGroupID 
		{
			get 
			{ 
				if(!Properties.ContainsKey("RenderStartGroupID"))
					return null;
				return (string)Properties["RenderStartGroupID"];
			}
			set 
			{ 
				// Stored first because GetStartGroupNode reads the property back.
				Properties["RenderStartGroupID"] = value; 
				// The start node is resolved immediately through the Groups collection, so the ID
				// must name a group known to Groups at this point.
				StartGroupNode = GetStartGroupNode();
			}
		}

		///<summary>
		/// Drop shadow color.
		///</summary>
		[Category("Drop Shadow"), 
		 Description("Shadow base color.")]
		public Color ShadowColor
		{
			get 
			{ 
				// DimGray when unset; converted with ColorTranslator.ToHtml when written into the
				// IE script.
				if(!Properties.ContainsKey("ShadowColor"))
					return Color.DimGray;
				return (Color)Properties["ShadowColor"];
			}
			set 
			{ 
				Properties["ShadowColor"] = value; 
			}
		}
	
		///<summary>
		/// Whether drop shadow is enabled for expanded groups.
		///</summary>
		[Category("Drop Shadow"), 
		 Description("Please use this feature carefully when combined with the ExpandEffect property. Only Fade, Pixelate and Dissolve effects are recommended.")]
		public bool ShadowEnabled
		{
			get 
			{ 
				// Honored only where IsBrowserSupportingShadows holds: up-level IE 5 or later, not
				// on a Mac.
				if(!Properties.ContainsKey("ShadowEnabled"))
					return false;
				return (bool)Properties["ShadowEnabled"];
			}
			set 
			{ 
				Properties["ShadowEnabled"] = value; 
			}
		}
		
		///<summary>
		/// Expanded group drop shadow offset.
		///</summary>
		[Category("Drop Shadow"), 
		 Description("Shadow distance from the expanded menu group."), 
		 DefaultValue(4)]
		public int ShadowOffset
		{
			get 
			{ 
				// Pixels; 4 when unset, matching the DefaultValue attribute.
				if(!Properties.ContainsKey("ShadowOffset"))
					return 4;
				return (int)Properties["ShadowOffset"];
			}
			set 
			{ 
				Properties["ShadowOffset"] = value; 
			}
		}


		//--------------------------------
		// Event Raising
		//--------------------------------
		
		private void OnMenuItemSelected(MenuItemSelectedEventArgs e)
		{
			// Does nothing when there are no subscribers.
			if(MenuItemSelected != null) MenuItemSelected(this, e);
		}


		//--------------------------------
		// Public Methods
		//--------------------------------

		///<summary>
		/// Constructor.
		///</summary>
		public ASPnetMenu() : base("div")
		{                                                                 
            // LicenseManager.Validate throws a LicenseException when no valid license can be
            // granted, so construction fails before any other state is set up.
            license = LicenseManager.Validate(typeof(ASPnetMenu), this);
      
			// The group collection keeps a reference back to this menu; its lookup table is
			// refreshed by InitMenuDataProperties.
			Groups = new MenuGroups(this);
        }
        
		///<summary>
		/// Called by the .NET framework to release resources associated with the controls instances and all of its children.
		///</summary>
		public override void Dispose()
		{              			
            // The license is disposed once and nulled before the base class releases the control.
            if(license != null)
            {
                license.Dispose();
                license = null;
            }

            base.Dispose();
		}

		///<summary>
		/// Handles a postback raised by selecting a menu item on the client.
		///</summary>
		public void RaisePostBackEvent(string eventArgument)
		{
			// The event fires even when the posted ID matches no item, in which case Item is null.
			// Selection itself is not changed here; UpdateSelectedItem reads the same argument
			// from the request.
			MenuItemSelectedEventArgs e = new MenuItemSelectedEventArgs();
			e.ItemID = PostBackItemID = eventArgument;
			e.Item = GetMenuItemByID(eventArgument);
			OnMenuItemSelected(e);
		}
					
		public void GoFirstInGroup()
		{				
			// All four navigation methods do nothing without a current selection. Their
			// assignments go through the SelectedItem setter, so they may redirect.
			if(SelectedItem == null)
				return;
			
			// Scans the selected item's group from its first child and stops at the first
			// selectable item, which may be the current item itself.
			XmlNode item = SelectedItem.ParentGroup.GroupNode.FirstChild;
			while(item != null)
			{
				MenuItem menuItem = MenuItemFromElement((XmlElement)item);
				if(menuItem.IsSelectable == true)
				{					
					SelectedItem = menuItem;
					break; 
				}
				item = item.NextSibling;
			}		
		}

		public void GoPreviousInGroup()
		{						
			GoPreviousInGroup(false);
		}

		public void GoPreviousInGroup(bool wrap)
		{	
			if(SelectedItem == null)
				return;
			
			// Walks backwards from the selected item, skipping items that are not selectable.
			XmlNode item = SelectedItem.ItemNode.PreviousSibling;
			while(item != null)
			{
				MenuItem menuItem = MenuItemFromElement((XmlElement)item);
				if(menuItem.IsSelectable == true)
				{					
					SelectedItem = menuItem;
					return; 
				}
				item = item.PreviousSibling;
			}			
			// With wrap set and nothing selectable before the current item, it falls back to the
			// group's last selectable item. In a group where only the current item is selectable,
			// that is the current item again.
			if(wrap)
				GoLastInGroup();
		}

		public void GoNextInGroup()
		{
			GoNextInGroup(false);
		}

		public void GoNextInGroup(bool wrap)
		{	
			if(SelectedItem == null)
				return;
			
			// Mirror of GoPreviousInGroup. It walks forward and, when wrapping, falls back to the
			// group's first selectable item.
			XmlNode item = SelectedItem.ItemNode.NextSibling;
			while(item != null)
			{
				MenuItem menuItem = MenuItemFromElement((XmlElement)item);
				if(menuItem.IsSelectable == true)
				{					
					SelectedItem = menuItem;
					return; 
				}
				item = item.NextSibling;
			}
			if(wrap)
				GoFirstInGroup();
		}

		public void GoLastInGroup()
		{
			if(SelectedItem == null)
				return;
			
			// Scans the group backwards from its last child and selects the first selectable item
			// found.
			XmlNode item = SelectedItem.ParentGroup.GroupNode.LastChild;
			while(item != null)
			{
				MenuItem menuItem = MenuItemFromElement((XmlElement)item);
				if(menuItem.IsSelectable == true)
				{					
					SelectedItem = menuItem;
					break; 
				}
				item = item.PreviousSibling;
			}	
		}

		///<summary>
		/// Load menu structure from a string.
		///</summary>		
		public void LoadMenuData(string MenuDataXml)
		{
			// Replaces the whole tree, including any attributes written into the previous one.
			// Malformed XML throws an XmlException before MenuDataDoc is populated.
			MenuDataDoc = new XmlDocument();
			MenuDataDoc.XmlResolver = null;
			MenuDataDoc.LoadXml(MenuDataXml);
			// Initialization runs before MenuStructureCreated, so handlers see the defaults,
			// groups and selection of the new data.
			InitMenuDataProperties();

			if(menuStructureCreatedEventHandler != null)
				menuStructureCreatedEventHandler(this, EventArgs.Empty);
		}		

		///<summary>
		/// Save menu structure to a string.
		///</summary>	
		public string SaveMenuData()
		{
			// The returned XML includes the state attributes this class writes into the tree, such
			// as IsSelected, IsChildSelected and ClientSideID.
			return MenuDataDoc.InnerXml;
		}


		//--------------------------------
		// Drawing Logic
		//--------------------------------
		
		protected override object SaveViewState()
		{
			object baseState = base.SaveViewState();					
			// The view state layout is base state, menu XML and settings table, in that order;
			// LoadViewState reads them by the same positions.
			return new object[] {baseState, MenuDataDoc==null ? null : MenuDataDoc.InnerXml, Properties}; 
		}

		protected override void LoadViewState(object savedState)
		{
			if(savedState != null)
			{
				// Restoring the XML goes through LoadMenuData, so InitMenuDataProperties and
				// MenuStructureCreated run again on each postback. On a POST the URL-based
				// selection is skipped, which leaves the saved IsSelected attributes in place for
				// FindSelectedMenuItem.
				Object[] state = (Object[])savedState;

				if(state[0] != null)
					base.LoadViewState(state[0]);
				if(state[1] != null)
					LoadMenuData((string)state[1]);
				// The settings table is restored after the XML, so during InitMenuDataProperties
				// the null checks run against the settings present before view state was loaded,
				// and the saved table then replaces them.
				if(state[2] != null)
					Properties = (Hashtable)state[2];
			}
		}

        internal bool RunningInDesignMode()
        {
            // True only while the control is hosted on a designer surface.
            return Site != null && Site.DesignMode;
        }

		protected override void OnPreRender(EventArgs e)
		{
			base.OnPreRender(e);

			// Recomputed here so a RenderStartGroupID change or new data made after
			// InitMenuDataProperties is reflected in rendering.
			StartGroupNode = GetStartGroupNode();

			// The selection is computed now unless a SelectedItem read already did it. It must be
			// settled before rendering because the renderers read the IsSelected attributes.
			if(!selectedItemUpdated)
				UpdateSelectedItem();
		}
		
		protected override void Render(HtmlTextWriter output)
		{			
			output = new HtmlTextWriter(output);
			
			// Apply style="position:absolute;visibility:hidden;z-index:111;" to make the control invisible on initial load.
		    if(FloatingAlignment != ASPnetMenuAlignment.None || Alignment != ASPnetMenuAlignment.None || IsContextMenu)
		    {  			        
			    // Floating, aligned and context menus start hidden and absolutely positioned; the
			    // positioning or context script makes them visible later.
			    Attributes["style"] = "position:absolute;visibility:hidden;z-index:111;";
		    }

            // WebControl.Render opens the div with its attributes on this writer, calls
            // RenderContents and then closes the div.
            base.Render(output);   						
		}
		
		protected override void RenderContents(HtmlTextWriter output)
		{								
			// Design surfaces get a placeholder message, because the menu depends on a live
			// request, its browser data and the server paths.
			if(RunningInDesignMode())
			{
				RenderMessage(output, "Please run the page to see the output.");
				return;
			}

			// Determine Browser Type ==============
			DetermineBrowserCapabilities();

			// The noscript block for search engines is written in addition to the normal rendering
			// below, not instead of it.
			if(RenderSearchEngineStructure && isBrowserSearchEngine)     
				RenderMenuForSearchEngine(output);
									
            if(warn())
            {
       		    RenderMessage(output, "Demo version. Purchase the full version <a href=http://www.vendor.example/pricing.aspx target=_blank><font color=silver>here</font></a>.");
                return;
            }

            // A down-level client with an include file receives only that file's contents, written
            // verbatim.
            if(isBrowserDownLevel && DownLevelIncludeFile != null)
            {
                RenderDownLevelOutput(output);
                return;
            }

			// Shown when no MenuData path was set and the top group built in code holds no items.
			if(MenuData == null && !Util.GroupNodeContainsItems(TopGroupNode))
			{
				RenderMessage(output, "Please specify the <b>MenuData</b> XML file property.");
				return;
			}

			// Disabled menus and down-level clients get RenderGroup on the start group alone,
			// without the recursive subgroup pass, client IDs or scripts.
			if(!Enabled || isBrowserDownLevel)		// - if the control is disabled (Enabled == false), render down-level menu
			{               													
				RenderMenuDownLevel(output);								
				if(useDefaultStyle)
					RenderDefaultStyleDefinitions(output);
			}
			else                                         
			{												
				// IDs must be assigned before rendering, because the group renderers and the float
				// script read the ClientSideID attributes.
				AddClientSideIDs(StartGroupNode);

				// Draw the menu
				RenderMenuContents(output);
				RenderRolloverImages(output);
				if(useDefaultStyle)
					RenderDefaultStyleDefinitions(output);
				// Scripts come after the markup because some of them look up elements written
				// above, such as the subgroup container div.
				RenderClientScript(output);	
			}
			
			// Validation runs after all output has been written.
			if(PerformPageValidate)
				Page.Validate();
		}       		

		internal XmlElement GetStartGroupNode()
        {       
			// Without a start ID rendering begins at the top group; otherwise the ID is resolved
			// through the Groups collection.
			if(RenderStartGroupID == null)
				return TopGroupNode;

			return Groups[RenderStartGroupID].GroupNode;        
		}
        
		internal void AdjustGroupOrientation(ref MenuGroupRenderBase group)
		{                        
            // FreeStyle keeps whatever orientation each group already carries.
            if(MenuStyle == ASPnetMenuStyle.FreeStyle)
				return;

			// The start group follows MenuStyle: vertical for ClassicVertical and horizontal for
			// every other non-FreeStyle style. Nested groups without an orientation become
			// vertical.
			if(group.GroupNode == StartGroupNode)
			{                 
				if(MenuStyle == ASPnetMenuStyle.ClassicVertical)
					group.Orientation = "vertical";
				else                
					group.Orientation = "horizontal";					
			}
			else
			{             
                if(group.Orientation == null)
					group.Orientation = "vertical";                
			}		
		}

		private void RenderGroup(HtmlTextWriter output, XmlElement groupNode)
		{
	        // The renderer class depends on the browser flags set in RenderContents.
	        MenuGroupRenderBase group = GetMenuGroupRenderBase(groupNode);                			
			
			AdjustGroupOrientation(ref group);

	        group.Render(output);
		}

		private void RenderMenuContents(HtmlTextWriter output)
		{												               												           
			// The countdown budget is initialized from RenderDrillDownDepth before the recursive
			// pass.
			CurrentRenderingLevel = RenderDrillDownDepth;

			RenderSubMenuContents(output, StartGroupNode);
		}

		private void RenderSubMenuContents(HtmlTextWriter output, XmlElement groupNode)
		{	 
			// Each level spends one unit of budget on entry and refunds it on exit.
			CurrentRenderingLevel--;

			RenderGroup(output, groupNode);

			if(groupNode == StartGroupNode)
			{
				// Outside IE4, all subgroup markup goes into a div named ClientID + "subgs", which
				// the Mozilla path's script later moves and the onload handler written for IE
				// passes to aspnm_moveSubgroups.
				if(!isBrowserIE4)
				{						
					output.AddAttribute("id", this.ClientID + "subgs");
					output.RenderBeginTag(HtmlTextWriterTag.Div);
				}
				else
				{
					// For IE4 this closes the control's own div, opened by WebControl.Render on
					// this writer, and opens an unnamed div, so subgroups follow the menu;
					// WebControl's closing call then ends that unnamed div.
					output.RenderEndTag();
					output.RenderBeginTag(HtmlTextWriterTag.Div);
				}
			}

            // Recursion stops only when the budget hits exactly zero. With RenderDrillDownDepth 2,
            // the start group brings it to 1 and recurses, and its subgroups bring it to 0 and
            // stop, giving two levels. With 0 the budget goes to -1, -2 and so on and never stops.
            if(CurrentRenderingLevel != 0)
			    foreach(XmlNode curItem in groupNode.ChildNodes)
			    {
					if(Util.IsNodeMenuItem(curItem))
				    {
						// Only an item's first child group is rendered; the break skips any
						// others.
						foreach(XmlNode curGroup in curItem.ChildNodes)
						    if(Util.IsNodeMenuGroup(curGroup))
							{
					            RenderSubMenuContents(output, (XmlElement)curGroup);
								break;
							}
				    }
			    }

			if(groupNode == StartGroupNode)
			{
				if(isBrowserMacIE)
					output.Write("<table style='display:none'><tr><td></td></tr></table>");   

				// Closes the "subgs" div opened above, after every nested group has been written
				// into it.
				if(!isBrowserIE4)
					output.RenderEndTag();
			}

			// Restoring the budget lets sibling groups at the same depth start from the same
			// value.
			CurrentRenderingLevel++;
		}

		private void RenderMenuDownLevel(HtmlTextWriter output)
		{			
			RenderGroup(output, StartGroupNode);
		}

		private void RenderMenuForSearchEngine(HtmlTextWriter output)
		{
			// Browsers that run script ignore noscript content, so only clients without script see
			// these links.
			output.RenderBeginTag(HtmlTextWriterTag.Noscript);
			output.WriteLine();
			output.WriteLine();
			RenderStartGroupForSearchEngine(output);
			output.RenderEndTag();
		}
			
		private void RenderStartGroupForSearchEngine(HtmlTextWriter output)
		{
			// The budget is reset here because the search engine output runs before the normal
			// rendering pass.
			CurrentRenderingLevel = RenderDrillDownDepth;
			
			foreach(XmlNode curItem in StartGroupNode.ChildNodes)
			{
				if(Util.IsNodeMenuItem(curItem))
				{
					// Each item of the start group renders its own search engine links, with a
					// fresh renderer for the start group as its parent.
					new MenuItemDefault((XmlElement)curItem, GetMenuGroupRenderBase(StartGroupNode), this).RenderForSearchEngine(output, "");
				}
			}
		}

		private void RenderRolloverImages(HtmlTextWriter output)
		{						
			// A hidden table at the page corner holds every registered image at zero size.
			output.Write("<table style=\"position:absolute;top:0px;left:0px;visibility:hidden;\"><tr><td>");			
			for(int i=0; i<ImageList.Count; i++) 
			{
				output.Write("<img src=\"" + ImageList[i] + "\" width=\"0\" height=\"0\" alt=\"\" />");
			}			
            output.Write("</td></tr></table>");
        }
        
        internal MenuGroupRenderBase GetMenuGroupRenderBase(XmlElement groupNode)
		{
			MenuGroupRenderBase renderClass;

			// Down-level is checked first. Otherwise IE 4 and later gets the IE renderer, and the
			// Mozilla class, which includes Opera 7 and later, gets the NN6 renderer.
			if(isBrowserDownLevel)
				renderClass = new MenuGroupDefault(groupNode, this);
			else if(isBrowserIE4Plus)
				renderClass = new MenuGroupIE4(groupNode, this);
			else if(isBrowserMozilla)
				renderClass = new MenuGroupNN6(groupNode, this);
			else
				renderClass = new MenuGroupDefault(groupNode, this);

			return renderClass;
		}
		
		private void RenderMessage(HtmlTextWriter output, string Message)
		{			
			// The message is inserted as HTML, so callers can pass markup such as bold text.
			output.Write( "<div style=\"background-color:#3F3F3F;border:1px;border-style:solid;border-bottom-color:black;border-right-color:black;border-left-color:lightslategray;border-top-color:lightslategray;color:cornsilk;padding:2px;font-family:verdana;font-size:12px;");
				// In design mode the box fills the designer's height, and it fills the width when
				// the control has an explicit Width.
				if(RunningInDesignMode())
					output.Write("height:100%;");
				if(Width.IsEmpty) 
					output.Write("\">");
				else
					output.Write("width:100%\">");
				output.Write("<b>ASP.NET Menu</b> :: " + Message + "</div>");
		}           

		///<summary>
		/// Initialization properties.
		///</summary>
		internal void InitMenuDataProperties()
		{                          
			// Without a MenuData root element nothing is initialized, and TopGroupNode and the
			// settings keep their previous values.
			XmlNode menuDataElement = Util.FindChildMenuDataNode(MenuDataDoc);
            
			if(menuDataElement == null)
				return;

			// Init the "top" group collection.
			TopGroupNode = (XmlElement)Util.FindChildGroupNode(menuDataElement);
			// Groups must be refreshed after TopGroupNode changes and before GetStartGroupNode
			// below, because a start group ID is looked up in it. The following lines copy root
			// attributes into settings that are still unset, and read the force-highlighted item
			// from IsForceHighlighted attributes already in the XML.
			Groups.UpdateGroups();

			// Init the "BaseURL" property if needed.
			if(menuDataElement.Attributes["BaseURL"] != null && BaseURL == null)
				BaseURL = menuDataElement.Attributes["BaseURL"].Value;

			// Init the "ImagesBaseURL" property if needed.
			if(menuDataElement.Attributes["ImagesBaseURL"] != null && ImagesBaseURL == null)
				ImagesBaseURL = menuDataElement.Attributes["ImagesBaseURL"].Value;

			// Init the "DefaultGroupChildSelectedCssClass" property if needed.
			if(menuDataElement.Attributes["DefaultGroupChildSelectedCssClass"] != null && DefaultGroupChildSelectedCssClass == null)
				DefaultGroupChildSelectedCssClass = menuDataElement.Attributes["DefaultGroupChildSelectedCssClass"].Value;

			// Init the "DefaultGroupCssClass" property if needed.
			if(menuDataElement.Attributes["DefaultGroupCssClass"] != null && DefaultGroupCssClass == null)
				DefaultGroupCssClass = menuDataElement.Attributes["DefaultGroupCssClass"].Value;

			// Init the "DefaultGroupSelectedCssClass" property if needed.
			if(menuDataElement.Attributes["DefaultGroupSelectedCssClass"] != null && DefaultGroupSelectedCssClass == null)
				DefaultGroupSelectedCssClass = menuDataElement.Attributes["DefaultGroupSelectedCssClass"].Value;
										
			// Init the "DefaultItemChildExpandedCssClass" property if needed.
			if(menuDataElement.Attributes["DefaultItemChildExpandedCssClass"] != null && DefaultItemChildExpandedCssClass == null)
				DefaultItemChildExpandedCssClass = menuDataElement.Attributes["DefaultItemChildExpandedCssClass"].Value;

			// Init the "DefaultItemChildSelectedCssClass" property if needed.
			if(menuDataElement.Attributes["DefaultItemChildSelectedCssClass"] != null && DefaultItemChildSelectedCssClass == null)
				DefaultItemChildSelectedCssClass = menuDataElement.Attributes["DefaultItemChildSelectedCssClass"].Value;

			// Init the "DefaultItemChildSelectedCssClassDown" property if needed.
			if(menuDataElement.Attributes["DefaultItemChildSelectedCssClassDown"] != null && DefaultItemChildSelectedCssClassDown == null)
				DefaultItemChildSelectedCssClassDown = menuDataElement.Attributes["DefaultItemChildSelectedCssClassDown"].Value;

			// Init the "DefaultItemChildSelectedCssClassOver" property if needed.
			if(menuDataElement.Attributes["DefaultItemChildSelectedCssClassOver"] != null && DefaultItemChildSelectedCssClassOver == null)
				DefaultItemChildSelectedCssClassOver = menuDataElement.Attributes["DefaultItemChildSelectedCssClassOver"].Value;

			// Init the "DefaultItemCssClass" property if needed.
			if(menuDataElement.Attributes["DefaultItemCssClass"] != null && DefaultItemCssClass == null)
				DefaultItemCssClass = menuDataElement.Attributes["DefaultItemCssClass"].Value;
										
			// Init the "DefaultItemCssClassOver" property if needed.
			if(menuDataElement.Attributes["DefaultItemCssClassOver"] != null && DefaultItemCssClassOver == null)
				DefaultItemCssClassOver = menuDataElement.Attributes["DefaultItemCssClassOver"].Value;

			// Init the "DefaultItemCssClassDown" property if needed.
			if(menuDataElement.Attributes["DefaultItemCssClassDown"] != null && DefaultItemCssClassDown == null)
				DefaultItemCssClassDown = menuDataElement.Attributes["DefaultItemCssClassDown"].Value;

			// Init the "DefaultItemSelectedCssClass" property if needed.
			if(menuDataElement.Attributes["DefaultItemSelectedCssClass"] != null && DefaultItemSelectedCssClass == null)
				DefaultItemSelectedCssClass = menuDataElement.Attributes["DefaultItemSelectedCssClass"].Value;

			// Init the "DefaultItemSelectedCssClassDown" property if needed.
			if(menuDataElement.Attributes["DefaultItemSelectedCssClassDown"] != null && DefaultItemSelectedCssClassDown == null)
				DefaultItemSelectedCssClassDown = menuDataElement.Attributes["DefaultItemSelectedCssClassDown"].Value;

			// Init the "DefaultItemSelectedCssClassOver" property if needed.
			if(menuDataElement.Attributes["DefaultItemSelectedCssClassOver"] != null && DefaultItemSelectedCssClassOver == null)
				DefaultItemSelectedCssClassOver = menuDataElement.Attributes["DefaultItemSelectedCssClassOver"].Value;

			// Init the "DefaultItemSpacing" property if needed.
			if(menuDataElement.Attributes["DefaultItemSpacing"] != null)
				DefaultItemSpacing = Int32.Parse(menuDataElement.Attributes["DefaultItemSpacing"].Value);			

			// Init the "DefaultTarget" property if needed.
			if(menuDataElement.Attributes["DefaultTarget"] != null && DefaultTarget == null)
				DefaultTarget = menuDataElement.Attributes["DefaultTarget"].Value;			

			// Set selected item and force highlighted item if any
			forceHighlightedItem = FindForceHighlightedMenuItem();
			
			// The start group must be known before FindCurrentMenuItem, because the URL search
			// begins at StartGroupNode.
			StartGroupNode = GetStartGroupNode();
			
			// URL matching runs only for GET requests. On POST the selection is left to
			// UpdateSelectedItem, which uses the postback target or the attributes restored from
			// view state.
			if(Context.Request.HttpMethod == "GET")
                SetSelectedItem(FindCurrentMenuItem());						
			
		}		
		
		private void UpdateSelectedItem()
		{		
			// Marked first, so OnPreRender knows the update happened even when the method returns
			// early below.
			selectedItemUpdated = true;

			// An explicit SelectedItem assignment wins over anything derived from the request.
			if(selectedItemSet)
				return;			
			
			if(Page.Request.HttpMethod == "POST")
			{				
				string eventSource = Page.Request.Params["__EVENTTARGET"];
				// __EVENTTARGET holds the unique ID of the control that posted back; FindControl
				// resolves it, and a null target means no control.
				Control c = (eventSource == null ? null : Page.FindControl(eventSource));

				if(this == c)
				{
					// For a postback from this menu the argument is the clicked item's ID. An
					// unknown ID yields null and clears the selection.
					string eventArgument = Page.Request.Params["__EVENTARGUMENT"];
						
					MenuItem newSelectedItem = GetMenuItemByID(eventArgument);
					if(selectedItem != newSelectedItem)
						SetSelectedItem(newSelectedItem);
				}
				else 
					SetSelectedItem(FindSelectedMenuItem());
			}
			else if(Page.Request.HttpMethod == "GET")
				SetSelectedItem(FindCurrentMenuItem());
		}		
		
		private void SetSelectedItem(MenuItem newSelectedItem)
		{
			// The field and the tree attributes are always updated together, so renderers and
			// getters agree.
			selectedItem = newSelectedItem;
            SetSelectedAttributes(newSelectedItem==null ? null : newSelectedItem.ItemNode);
		}

		private void SetSelectedAttributes(XmlNode givenItem)
		{   
			// Both attributes are cleared from the whole tree first, so at most one selected path
			// remains.
			ClearAttributeFromAll("IsSelected");			
			ClearAttributeFromAll("IsChildSelected");     
 
            if(givenItem == null)
                return;

			((XmlElement)givenItem).SetAttribute("IsSelected", true.ToString());                     
            ((XmlElement)givenItem.ParentNode).SetAttribute("IsSelected", true.ToString());     		
			// The item and its own group get IsSelected, and the walk then starts at the item that
			// owns that group. For Top > A > G1 > B with B selected, B and G1 get IsSelected, then
			// A and Top get IsChildSelected.
			SetChildSelectedAttributes(givenItem.ParentNode.ParentNode);
		}

		private void SetChildSelectedAttributes(XmlNode curItem)
		{           
			// Recursion ends at the first ancestor that is not a MenuItem, which is the MenuData
			// root above the top group.
			if(curItem.Name != "MenuItem")
				return;

			((XmlElement)curItem).SetAttribute("IsChildSelected", true.ToString());									
			((XmlElement)curItem.ParentNode).SetAttribute("IsChildSelected", true.ToString());
            
			SetChildSelectedAttributes(curItem.ParentNode.ParentNode);
		}

		private void SetForceHighlightedAttributes(XmlNode givenItem)
		{
			// Works like the selection marking, with the force-highlight attribute names.
			ClearAttributeFromAll("IsForceHighlighted");			
			ClearAttributeFromAll("IsChildForceHighlighted");      
 
			if(givenItem == null)
				return;

			((XmlElement)givenItem).SetAttribute("IsForceHighlighted", true.ToString());
			((XmlElement)givenItem.ParentNode).SetAttribute("IsForceHighlighted", true.ToString());      		
			SetChildForceHighlightedAttributes(givenItem.ParentNode.ParentNode);
		}
		          
        private void ClearAttributeFromAll(string attributeName)
		{             
			// Does nothing before any structure exists.
			if(TopGroupNode != null)
				ClearAttributeFromAll(attributeName, TopGroupNode);
		}

		private void ClearAttributeFromAll(string attributeName, XmlNode curNode)
		{         
			// Removing an absent attribute does nothing, so the call works on any element.
			curNode.Attributes.RemoveNamedItem(attributeName);

			foreach(XmlNode curChild in curNode.ChildNodes)
			{
				// Only elements are visited; other node kinds carry no attributes here.
				if(curChild.NodeType == XmlNodeType.Element)
					ClearAttributeFromAll(attributeName, curChild);
			}
		}      
		
        private void SetChildForceHighlightedAttributes(XmlNode curItem)
		{			
			if(curItem.Name != "MenuItem")
				return;

			((XmlElement)curItem).SetAttribute("IsChildForceHighlighted", true.ToString());
			((XmlElement)curItem.ParentNode).SetAttribute("IsChildForceHighlighted", true.ToString());      		
			// Marks each owning item and its group, walking up two levels at a time until the
			// MenuData root ends the recursion.
			SetChildForceHighlightedAttributes(curItem.ParentNode.ParentNode);
		}

		///<summary>
		/// Add client-side "id" attributes to menu item elements. Used by client scripts.
		///</summary>
		private void AddClientSideIDs(XmlNode curGroup)
		{
			// IDs are numbered in pre-order. For ClientID "Menu1": the start group gets Menu1g1
			// and its first item Menu1i1; that item's subgroup gets Menu1g2 and its items Menu1i2
			// and Menu1i3; the next top-level item gets Menu1i4.
			groupCount++;			
			SetClientSideID((XmlElement)curGroup, this.ClientID + "g" + groupCount);
			
			foreach(XmlNode curItem in curGroup.ChildNodes)
			{
				if(Util.IsNodeMenuItem(curItem))
				{			
					itemCount++;											
					SetClientSideID((XmlElement)curItem, this.ClientID + "i" + itemCount);

					// As in rendering, only each item's first subgroup is numbered.
					foreach(XmlNode curNode in curItem.ChildNodes)
						if(Util.IsNodeMenuGroup(curNode))
						{
							AddClientSideIDs(curNode);
							break;
						}						
				}
			}			
		}
	
		private void SetClientSideID(XmlElement element, string newValue)
		{
			element.SetAttribute("ClientSideID", newValue);			
		}
	
		private void RenderClientScript(HtmlTextWriter output)
		{			 
			// Only IE 4 or later and the Mozilla class get client script; other browsers get
			// markup alone.
			if(isBrowserIE4Plus)
				RenderClientScriptIE4(output);
			else if(isBrowserMozilla)
				RenderClientScriptNN6(output);			
		}

		private void RenderClientScriptIE4(HtmlTextWriter output)
		{																
			StringBuilder s;

			// core script
			if(!Page.IsClientScriptBlockRegistered("aspnm_core_script")) 
			{				
				s = new StringBuilder();
				// The core script is either a script tag pointing at ClientScriptLocation or the
				// embedded code inline; see getCoreScript.
				s.Append( getCoreScript("IE4") );
			
				s.Append( Util.ScriptBegin );
				s.Append( getResourceContent("ALSARO.WebControls.Navigation.client_scripts.IE4corevars.js") );

				// Flags are changed by exact text replacement in the embedded variables script. If
				// the text differs, the replace silently does nothing.
				if(!HighlightExpandedPath)
					s.Replace("aspnm_highlightExpanded = true", "aspnm_highlightExpanded = false");

				if(!ShouldHideSelectElements())   
					s.Replace("aspnm_hideSelectElems = true", "aspnm_hideSelectElems = false");

				if(ShouldOverlayWindowedElements()) 					
					s.Replace("aspnm_overlayWindowed = false", "aspnm_overlayWindowed = true");

				if(ShadowEnabled && isBrowserSupportingShadows)
				{
					s.Replace("var aspnm_shadowEnabled = false", "var aspnm_shadowEnabled = true");
					s.Replace("var aspnm_shadowColor = '#777777'", "var aspnm_shadowColor = '" + System.Drawing.ColorTranslator.ToHtml(ShadowColor) + "'");
					s.Replace("var aspnm_shadowOffest = 4", "var aspnm_shadowOffest = " + ShadowOffset);
				}
		  
				// The Mac replacements run after the select and overlay settings above, so on Mac
				// IE both end up off whatever was chosen earlier.
				if(isBrowserMacIE)
				{
					s.Replace("var aspnm_mac = false", "var aspnm_mac = true");
					s.Replace("aspnm_hideSelectElems = true", "aspnm_hideSelectElems = false");
					s.Replace("aspnm_overlayWindowed = true", "aspnm_overlayWindowed = false");
				}

				if(isBrowserIE4)
					s.Replace("var aspnm_ie4 = false", "var aspnm_ie4 = true");

				s.Append( Util.ScriptEnd );

				output.Write(s);
				Page.RegisterClientScriptBlock("aspnm_core_script", s.ToString());
			}			

			// move script
			if(IsMovable && !Page.IsClientScriptBlockRegistered("aspnm_menu_move"))
			{		 				
				s = new StringBuilder();

				s.Append( Util.ScriptBegin );
				s.Append( getResourceContent("ALSARO.WebControls.Navigation.client_scripts.IE4move.js") );
            
				if(FloatingAlignment != ASPnetMenuAlignment.None)
					s.Replace("_is_floating_menu_", "true");
				else
					s.Replace("_is_floating_menu_", "false");
			
				s.Append( Util.ScriptEnd );

				output.Write(s);
				Page.RegisterClientScriptBlock("aspnm_menu_move", s.ToString());
			}
		
			// context menu script
			if(ShouldBeContextMenu() && !Page.IsClientScriptBlockRegistered("aspnm_menu_context"))
			{		 				
				s = new StringBuilder();

				s.Append( Util.ScriptBegin );
				s.Append( getResourceContent("ALSARO.WebControls.Navigation.client_scripts.IE4context.js") );				
				s.Append( Util.ScriptEnd );

				output.Write(s);
				Page.RegisterClientScriptBlock("aspnm_menu_context", s.ToString());
			}

			// register context controls 
			if(ShouldBeContextMenu() && ContextControlID != null)
			{          				
				// Each context menu bound to a control appends its own pair to the client arrays
				// and advances the shared counter.
				s = new StringBuilder();

				s.Append( Util.ScriptBegin );
				s.Append( "aspnm_contextMenus[aspnm_contextMenuCount] = '" + this.ClientID +"'; ");
				s.Append( "aspnm_contextControls[aspnm_contextMenuCount] = '" + ContextControlID +"'; ");
				s.Append( "aspnm_contextMenuCount++; ");
				s.Append( Util.ScriptEnd ); 
                
				output.Write(s);
			}
			
			// register context menus 
			if(ShouldBeContextMenu() && ContextControlID == null)
			{     				
				s = new StringBuilder();

				s.Append( Util.ScriptBegin );
				// Without a target control this menu becomes the page-wide context menu;
				// document.all is the IE lookup.
				s.Append( "aspnm_mainContextMenu = document.all['" + this.ClientID +"']; ");
				s.Append( Util.ScriptEnd ); 

				output.Write(s);
			}			
		 
			// float script
			if(FloatingAlignment != ASPnetMenuAlignment.None && !Page.IsClientScriptBlockRegistered("aspnm_menu_float"))
			{               
				string alignmentString = getAlignmentString(FloatingAlignment);

				s = new StringBuilder();

				s.Append( Util.ScriptBegin );
				s.Append( getResourceContent("ALSARO.WebControls.Navigation.client_scripts.IE4float.js") );
				s.Replace("_floating_offsetX", FloatingOffsetX.ToString());
				s.Replace("_floating_offsetY", FloatingOffsetY.ToString());
				s.Replace("_floating_alignment", "'" + alignmentString + "'");
				s.Replace("_floating_menu_", "'" + this.ClientID + "'");
				// The main group ID is read from TopGroupNode's ClientSideID attribute, which
				// AddClientSideIDs writes before scripts are rendered.
				s.Replace("_main_group_", "'" + TopGroupNode.Attributes["ClientSideID"].Value + "'");
				s.Append( Util.ScriptEnd );

				output.Write(s);
				Page.RegisterClientScriptBlock("aspnm_menu_float", s.ToString());
			}
		
			// align script
			else if(Alignment != ASPnetMenuAlignment.None)
  			{ 			   
				string alignmentString = getAlignmentString(Alignment);
				// Positions the menu now, makes it visible, and repeats the positioning on resize;
				// the handler uses JScript's object.event function syntax.
				string positionMenuFunctionBody = "aspnm_positionMenu(document.all['" + this.ClientID + "'], '" + alignmentString + "', " + OffsetX + ", " + OffsetY + ");document.all['" + this.ClientID + "'].style.visibility='visible';";
		
				s = new StringBuilder();

				s.Append( Util.ScriptBegin );
                s.Append("\n"+ positionMenuFunctionBody);
				s.Append("\nfunction window.onresize(){" + positionMenuFunctionBody + "}");																
				s.Append( Util.ScriptEnd );

				output.Write(s);
			}
			
			// Outside IE4, the body's onload is chained. The handler calls aspnm_moveSubgroups
			// with this menu's subgroup div and then any previous onload.
			if(!isBrowserIE4)
			{
				s = new StringBuilder();

				s.Append( Util.ScriptBegin );

				s.Append("\naspnm_oldBodyOnLoad[aspnm_menucount] = document.body.onload;");

				// The escaped quotes split the JavaScript string, so the counter's current value
				// is baked into the handler. The first menu's handler calls
				// aspnm_oldBodyOnLoad[0], the second's [1].
				string bodyOnLoadHandlerFunctionBody = "aspnm_moveSubgroups('" + this.ClientID + "subgs');return ((aspnm_oldBodyOnLoad[\"+aspnm_menucount+\"] != null) ? aspnm_oldBodyOnLoad[\"+aspnm_menucount+\"]() : true);";
				s.Append("\ndocument.body.onload = new Function(\"" + bodyOnLoadHandlerFunctionBody + "\");");

				s.Append("\naspnm_menucount++;");
				s.Append("\n");
				s.Append( Util.ScriptEnd );
		
				output.Write(s);
			}	

			// hotkeys
			if(KeyboardShortcuts.Length > 0)
			{
                s = new StringBuilder();
				s.Append( Util.ScriptBegin );
				// The trailing comma is removed before the entries become an array literal, so
				// "e1,e2," becomes "[e1,e2]".
				s.Append( "aspnm_accessKeys = aspnm_accessKeys.concat([" + KeyboardShortcuts.ToString().TrimEnd(new char[]{','}) + "]);\n");
				s.Append( Util.ScriptEnd );
				
				output.Write(s);
                
				// The key listener is registered as a startup script once per page.
				if(!Page.IsStartupScriptRegistered("aspnm_registerOnKeyDownListener"))
				{
					s = new StringBuilder();
					s.Append( Util.ScriptBegin );
					s.Append( "aspnm_registerOnKeyDownListener();" );
					s.Append( Util.ScriptEnd );
				
					Page.RegisterStartupScript("aspnm_registerOnKeyDownListener", s.ToString());
				}
			}
		}
        
		/// <summary>
		/// Mozilla-class counterpart of the IE writer. It uses getElementById, sets the Safari and
		/// Konqueror flags, has no shadow or expanded-path options, and writes the alignment script
		/// even for floating menus.
		/// </summary>
		private void RenderClientScriptNN6(HtmlTextWriter output)
		{								
			StringBuilder s;

			// core script
			if(!Page.IsClientScriptBlockRegistered("aspnm_core_script"))   
			{						
				s = new StringBuilder();
				s.Append( getCoreScript("NN6") );
			
				s.Append( Util.ScriptBegin );
				s.Append( getResourceContent("ALSARO.WebControls.Navigation.client_scripts.NN6corevars.js") );

				if(!ShouldHideSelectElements()) 		
					s.Replace("aspnm_hideSelectElems = true", "aspnm_hideSelectElems = false");

				if(ShouldOverlayWindowedElements()) 					
					s.Replace("aspnm_overlayWindowed = false", "aspnm_overlayWindowed = true");				

				if(isBrowserSafari)
					s.Replace("var aspnm_safari = false", "var aspnm_safari = true");

				if(isBrowserKonqueror)
					s.Replace("var aspnm_konqueror = false", "var aspnm_konqueror = true");

				s.Append( Util.ScriptEnd );

				output.Write(s);
				Page.RegisterClientScriptBlock("aspnm_core_script", s.ToString());
			}
      
			// move script
			if(IsMovable && !Page.IsClientScriptBlockRegistered("aspnm_menu_move"))
			{									
				s = new StringBuilder();

				s.Append( Util.ScriptBegin );
				s.Append( getResourceContent("ALSARO.WebControls.Navigation.client_scripts.NN6move.js") );
            
				if(FloatingAlignment != ASPnetMenuAlignment.None)
					s.Replace("_is_floating_menu_", "true");
				else
					s.Replace("_is_floating_menu_", "false");

				s.Append( Util.ScriptEnd );

				output.Write(s);
				Page.RegisterClientScriptBlock("aspnm_menu_move", s.ToString());
			}

			// context menu script
			if(ShouldBeContextMenu() && !Page.IsClientScriptBlockRegistered("aspnm_menu_context"))
			{		 				
                s = new StringBuilder();

				s.Append( Util.ScriptBegin );
				s.Append( getResourceContent("ALSARO.WebControls.Navigation.client_scripts.NN6context.js") );
				s.Append( Util.ScriptEnd );

				output.Write(s);
				Page.RegisterClientScriptBlock("aspnm_menu_context", s.ToString());
			}

			// register context controls
			if(ShouldBeContextMenu() && ContextControlID != null)
			{          				
				s = new StringBuilder();

				s.Append( Util.ScriptBegin );
				s.Append( "aspnm_contextMenus[aspnm_contextMenuCount] = '" + this.ClientID +"'; ");
				s.Append( "aspnm_contextControls[aspnm_contextMenuCount] = '" + ContextControlID +"'; ");
				s.Append( "aspnm_contextMenuCount++; ");
				s.Append( Util.ScriptEnd ); 

				output.Write(s);
			}
			
			// register context menus
			if(ShouldBeContextMenu() && ContextControlID == null)
			{     				
				s = new StringBuilder();

				s.Append( Util.ScriptBegin );
				s.Append( "aspnm_mainContextMenu = document.getElementById('" + this.ClientID +"'); ");
				s.Append( Util.ScriptEnd ); 

				output.Write(s);
			}

			// float script
			if(FloatingAlignment != ASPnetMenuAlignment.None && !Page.IsClientScriptBlockRegistered("aspnm_menu_float"))
			{				
				string alignmentString = getAlignmentString(FloatingAlignment);
					
				s = new StringBuilder();

				s.Append( Util.ScriptBegin );
				s.Append( getResourceContent("ALSARO.WebControls.Navigation.client_scripts.NN6float.js") );
				s.Replace("_floating_offsetX", FloatingOffsetX.ToString());
				s.Replace("_floating_offsetY", FloatingOffsetY.ToString());
				s.Replace("_floating_alignment", "'" + alignmentString + "'");
				s.Replace("_floating_menu_", "'" + this.ClientID + "'");
				// The main group ID comes from TopGroupNode's ClientSideID, as on the IE path.
				s.Replace("_main_group_", "'" + TopGroupNode.Attributes["ClientSideID"].Value + "'");
				s.Append( Util.ScriptEnd );

				output.Write(s);
				Page.RegisterClientScriptBlock("aspnm_menu_float", s.ToString());
			}

			// align script
			if(Alignment != ASPnetMenuAlignment.None)
			{
				string alignmentString = getAlignmentString(Alignment);
									
				s = new StringBuilder();

				s.Append( Util.ScriptBegin );
				s.Append( "aspnm_positionMenu(document.getElementById('" + this.ClientID + "'), '" + alignmentString + "', " + OffsetX + ", " + OffsetY + ");document.getElementById('" + this.ClientID + "').style.visibility='visible';");																
				s.Append( Util.ScriptEnd );

				output.Write(s);
			}

			// move up
			string subsDiv = "document.getElementById(\"" + this.ClientID + "subgs\")";
			// Always written on this path. It moves this menu's subgroup div to the front of the
			// first form, or of the body when the page has no form.
			s = new StringBuilder();

			s.Append( Util.ScriptBegin );
			s.Append ( "\nif (document.forms.length>0)");
			s.Append ( "\n  document.forms[0].insertBefore(" + subsDiv + ",this.firstChild);");
			s.Append ( "\nelse");
			s.Append ( "\n  document.body.insertBefore(" + subsDiv + ",this.firstChild);");			
			s.Append ( "\n");
			s.Append( Util.ScriptEnd );		

			output.Write(s);	

			// hotkeys
			if(KeyboardShortcuts.Length > 0)
			{
				s = new StringBuilder();
				s.Append( Util.ScriptBegin );				
				s.Append( "aspnm_accessKeys = aspnm_accessKeys.concat([" + KeyboardShortcuts.ToString().TrimEnd(new char[]{','}) + "]);\n");
				s.Append( Util.ScriptEnd );
				
				output.Write(s);
                
				// The listener key here differs from the IE path's key, and each is checked only
				// on its own path.
				if(!Page.IsStartupScriptRegistered("aspnm_keyboard_init"))
				{
					s = new StringBuilder();
					s.Append( Util.ScriptBegin );
					s.Append( "aspnm_registerOnKeyDownListener();" );
					s.Append( Util.ScriptEnd );
				
					Page.RegisterStartupScript("aspnm_keyboard_init", s.ToString());
				}
			}
		}
		
		private void RenderClientScriptNN4(HtmlTextWriter output)
		{
		}

		private string getResourceContent(string resourceID)
		{	
			// The resource name must match the embedded name exactly. GetManifestResourceStream
			// returns null for an unknown name, and the StreamReader constructor then throws.
			Stream myStream = Assembly.GetAssembly(this.GetType()).GetManifestResourceStream(resourceID);
			StreamReader myReader = new StreamReader(myStream);

			return myReader.ReadToEnd();
		}  

		private string getCoreScript(string CoreScriptID)
		{            
			// Any ID other than "IE4" or "NN6" returns an empty result.
			string resultCoreScript = "";

			switch(CoreScriptID)
			{
				case "IE4": 
					// Render either the include-file version or the internal client script for core script

					if(ClientScriptLocation != null && File.Exists(Context.Server.MapPath(ClientScriptLocation+"IE4core.js")))
					{                                                    	
						resultCoreScript = "<script language=\"javascript\" src=\"" + ClientScriptLocation + "IE4core.js\" type=\"text/javascript\"></script>"; 
						break;
					}
					
					resultCoreScript = Util.ScriptBegin;
					resultCoreScript += getResourceContent("ALSARO.WebControls.Navigation.client_scripts.IE4core.js");						
			    	resultCoreScript += Util.ScriptEnd;

					break;

				case "NN6":

					if(ClientScriptLocation != null && File.Exists(Context.Server.MapPath(ClientScriptLocation+"NN6core.js")))
					{     
						resultCoreScript = "<script language=\"javascript\" src=\"" + ClientScriptLocation + "NN6core.js\" type=\"text/javascript\"></script>";                      
					}
					else
					{
						resultCoreScript = Util.ScriptBegin;
						resultCoreScript += getResourceContent("ALSARO.WebControls.Navigation.client_scripts.NN6core.js");						
						resultCoreScript += Util.ScriptEnd;
					}

					break;
			}

			return resultCoreScript;
		}

	    private void RenderDefaultStyleDefinitions(HtmlTextWriter output)
		{
            // The embedded stylesheet is wrapped in a style element and written inline.
            string defaultStyleScript = "<style type=\"text/css\">";            
            defaultStyleScript += getResourceContent("ALSARO.WebControls.Navigation.defaultStyle.css");            
			defaultStyleScript += "</style>";	

            output.Write(defaultStyleScript);
		}		

		///<summary>
		/// Add an item to the registered image list.
		///</summary>
		internal void AddToImageList(string ImageName)
		{
			// Exact-string duplicates are skipped, so each image is written once.
			if(!ImageList.Contains(ImageName))
				ImageList.Add(ImageName);
		}

		//--------------------------------
		// Browser Capabilities Detection
		//--------------------------------
		
		private void DetermineBrowserCapabilities()
		{                       
			// Order matters, because later checks read flags set above. IsBrowserIE4 reads
			// isBrowserIE4Plus, IsBrowserDownLevel reads the Mozilla and IE flags, and the shadow
			// and select checks read isBrowserUpLevel.
			isBrowserIE4Plus						= IsBrowserIE4Plus();
			isBrowserIE4							= IsBrowserIE4();
			isBrowserMacIE							= IsBrowserMacIE();
			isBrowserWinIE5point5Plus				= IsBrowserWinIE5point5Plus();
			isBrowserOpera							= IsBrowserOpera();
			isBrowserMozilla						= IsBrowserMozilla();
			isBrowserSafari							= IsBrowserSafari();
			isBrowserKonqueror						= IsBrowserKonqueror();
			isBrowserDownLevel						= IsBrowserDownLevel();
			isBrowserUpLevel						= !isBrowserDownLevel;
			isBrowserSupportingShadows				= IsBrowserSupportingShadows();
			isBrowserSupportingExpandEffects		= IsBrowserSupportingExpandEffects();
			isBrowserSupportingOverlayWindowedElements = IsBrowserSupportingOverlayWindowedElements();
			isBrowserSupportingHidingSelectElements = IsBrowserSupportingHidingSelectElements();
			isBrowserSupportingContextMenus			= IsBrowserSupportingContextMenus();		
			isBrowserSearchEngine					= IsBrowserSearchEngine();
		}

		private bool IsBrowserIE4Plus()
		{
			return (Context.Request.Browser.Browser == "IE" && Context.Request.Browser.MajorVersion >= 4); 
		}		
                 
		private bool IsBrowserIE4()
		{
			return (isBrowserIE4Plus && Context.Request.Browser.MajorVersion == 4); 
		}     
	
		private bool IsBrowserMacIE()
		{
			// Matches platform strings beginning with "MAC" in any letter case.
			return (isBrowserIE4Plus && Context.Request.Browser.Platform.ToUpper().StartsWith("MAC")); 
		}

		private bool IsBrowserWinIE5point5Plus()
		{
			if(!isBrowserIE4Plus)
				return false;

			if(isBrowserMacIE)
				return false;

			// MinorVersion is fractional. IE 5.5 has major 5 and minor 0.5 and passes, while IE
			// 5.01 has minor 0.01 and fails.
			if(Context.Request.Browser.MajorVersion >= 6)
				return true;
			else if(Context.Request.Browser.MajorVersion == 5 && Context.Request.Browser.MinorVersion >= 0.5)
				return true;

			return false;
		}
		
		private bool IsBrowserOpera()
		{
			return (Context.Request.Browser.Browser == "Opera");
		}
		
		private bool IsBrowserMozilla()
		{
            // Netscape 5 or later and Opera 7 or later are both treated as the Mozilla class and
            // get the NN6 renderer and scripts.
            if( Context.Request.Browser.Browser == "Netscape" && Context.Request.Browser.MajorVersion >= 5)            
                return true;           
                    
            if(isBrowserOpera && Context.Request.Browser.MajorVersion >= 7)
				return true;

            return false;
		}

        private bool IsBrowserSafari()
        {
            // Safari and Konqueror are found by case-sensitive substrings of the user agent.
            return Context.Request.UserAgent.IndexOf("Safari") >= 0;
        }

        private bool IsBrowserKonqueror()
        {
            return Context.Request.UserAgent.IndexOf("Konqueror") >= 0;
        }

		private bool IsBrowserDownLevel()
		{	
			// This local copies the field of the same name.
			bool isBrowserMozilla = this.isBrowserMozilla;
			bool IsBrowserWindows = (isBrowserIE4Plus && !isBrowserMacIE);
			bool IsBrowserMac = (!isBrowserIE4 && isBrowserMacIE);
            
            
            // A browser is up-level when it is in the Mozilla class, IE 4 or later on Windows, or
            // IE 5 or later on a Mac. Mac IE 4 sets both IE4 and Mac flags, fails both IE tests
            // and is down-level.
            bool isBrowserKnown = (isBrowserMozilla || IsBrowserWindows || IsBrowserMac);
            return !isBrowserKnown;
		} 

		private bool IsBrowserSupportingShadows()
		{         			
			// Drop shadows need up-level IE 5 or later on Windows.
			return (isBrowserUpLevel && isBrowserIE4Plus && !isBrowserMacIE && Context.Request.Browser.MajorVersion >= 5); 
		}           

		private bool IsBrowserSupportingExpandEffects()
		{                                   
			// Must be IE5.5
			if(!isBrowserWinIE5point5Plus)
				return false;			

			// IE5+ on Windows NT 4 does not support transitions.
			if(Context.Request.Headers["User-Agent"].IndexOf("NT 4") > 0)
				return false;

			return true;
		}           

		private bool IsBrowserSupportingOverlayWindowedElements()
		{  
			// Overlay support is exactly the Windows IE 5.5-or-later test.
			return isBrowserWinIE5point5Plus;
		}     

		private bool IsBrowserSupportingHidingSelectElements()
		{
			// Every up-level browser except Mac IE can hide select elements.
			return (isBrowserUpLevel && !isBrowserMacIE);
		}        

        private bool IsBrowserSupportingContextMenus()
		{
			// Context menus are off for Safari and Opera, whether or not the browser is up-level.
			return (!isBrowserSafari && !isBrowserOpera);
		}   
     
		private bool IsBrowserSearchEngine()
		{
			string u = Context.Request.UserAgent;

			// A case-sensitive substring match against a fixed list of crawler tokens; a single
			// hit marks the client as a search engine.
			return (u.IndexOf("Googlebot") >= 0 || 
				u.IndexOf("SideWinder") >= 0 || 
				u.IndexOf("inktomi") >= 0 || 
				u.IndexOf("ZyBorg") >= 0 || 
				u.IndexOf("FAST-WebCrawler") >= 0 || 
				u.IndexOf("Lycos") >= 0 || 
				u.IndexOf("Scooter") >= 0 || 
				u.IndexOf("NPBot") >= 0 || 
				u.IndexOf("Gigabot") >= 0 || 
				u.IndexOf("MSNBOT") >= 0 || 
				u.IndexOf("SearchSpider") >= 0 || 
				u.IndexOf("Vagabondo") >= 0 || 
				u.IndexOf("almaden") >= 0 || 
				u.IndexOf("CipinetBot") >= 0 || 
				u.IndexOf("QuepasaCreep") >= 0 || 
				u.IndexOf("Gaisbot") >= 0 || 
				u.IndexOf("DoCoMo") >= 0 || 
				u.IndexOf("grub-client") >= 0 || 
				u.IndexOf("Openbot") >= 0 || 
				u.IndexOf("Ask Jeeves") >= 0 || 
				u.IndexOf("Girafabot") >= 0);
		}     
		
		internal bool ShouldOverlayWindowedElements()
		{
			// The setting applies only where the browser supports overlaying.
			return (isBrowserSupportingOverlayWindowedElements && OverlayWindowedElements);
		}     
     
		internal bool ShouldHideSelectElements()
		{
			// Do we support hide select elements?
			if(!isBrowserSupportingHidingSelectElements)
				return false;
				
			// We don't hide select elements if we overlay them.
			if(ShouldOverlayWindowedElements())
				return false;

			return HideSelectElements;
		}

		internal bool ShouldBeContextMenu()
		{
			// Both browser support and the IsContextMenu setting are required.
			return isBrowserSupportingContextMenus && IsContextMenu;
		}
        
		///<summary>
		/// Renders down-level content when appropriate (client is a down-level browser).
		///</summary>		
		private void RenderDownLevelOutput(HtmlTextWriter output)
		{
            // The file is read from the mapped path and written unchanged; a missing file throws.
            FileStream fs = new FileStream(Context.Server.MapPath(DownLevelIncludeFile), FileMode.Open, FileAccess.Read);
			StreamReader sr = new StreamReader(fs);

			output.Write( sr.ReadToEnd());
			fs.Close();         
		}

		private string getAlignmentString(ASPnetMenuAlignment Alignment)
		{
			string AlignmentString = "";
			// Any value not listed, such as None, yields an empty string.
			switch(Alignment)
			{
				case ASPnetMenuAlignment.TopLeft: 			
					AlignmentString = "topleft"; 
					break;

				case ASPnetMenuAlignment.TopRight: 
					AlignmentString = "topright"; 
					break;

				case ASPnetMenuAlignment.TopMiddle: 
					AlignmentString = "topmiddle"; 
					break;

				case ASPnetMenuAlignment.BottomLeft: 
					AlignmentString = "bottomleft"; 
					break;

				case ASPnetMenuAlignment.BottomMiddle: 
					AlignmentString = "bottommiddle"; 
					break;

				case ASPnetMenuAlignment.BottomRight: 
					AlignmentString = "bottomright"; 
					break;
			}

			return AlignmentString;
		}              

		private MenuItem GetMenuItemByID(string ItemID) 
		{
			// The search covers the whole tree from TopGroupNode, not only the rendered subtree,
			// and returns the first match in document order.
			return MenuItemFromElement(FindMenuItemElement(TopGroupNode, ItemID));
		}
	
		private MenuItem MenuItemFromElement(XmlElement itemElement)
		{
			// Returns null for nodes that are not menu items.
			if(!Util.IsNodeMenuItem(itemElement))
				return null;

			// New wrappers are built on every call, so two lookups of the same item give different
			// objects; compare items by ID or node.
			MenuGroup parentGroup = new MenuGroup((XmlElement)itemElement.ParentNode, this);
			return new MenuItem(itemElement, parentGroup, this);
		}

		///<summary>
		/// Recursive search in the DOM structure for an element (node) matching the specified criterium.
		///</summary>
		private XmlElement FindMenuItemElement(XmlNode curGroupNode, string ItemID)
		{
			if(curGroupNode == null)
				return null;

			// search this node
			foreach(XmlNode curItem in curGroupNode.ChildNodes)
			{
				// Depth-first search in document order: each item is tested before its subgroup is
				// searched.
				if(Util.IsNodeMenuItem(curItem) && curItem.Attributes["ID"] != null && curItem.Attributes["ID"].Value == ItemID)
					return (XmlElement)curItem;

				foreach(XmlNode curNode in curItem.ChildNodes)
					if(Util.IsNodeMenuGroup(curNode))
					{
						XmlElement foundItem = FindMenuItemElement(curNode, ItemID);
						if(foundItem != null)
							return foundItem;
						// Only an item's first subgroup is searched; the break stops after it
						// whether or not a match was found.
						break;
					}
			}

			return null;
		}
		
		///<summary>
		/// Recursive search in the DOM structure for an element (node) matching the specified criterium.
		///</summary>
		private XmlNode FindMenuItemNode(XmlNode curGroupNode, XmlNodeConditionDelegate MenuItemCondition)
		{
			if(curGroupNode == null)
				return null;

			// search this node
			foreach(XmlNode curItem in curGroupNode.ChildNodes)
			{
				// Same walk as FindMenuItemElement, but the match test is supplied as a delegate.
				if(Util.IsNodeMenuItem(curItem) && MenuItemCondition(curItem))
					return curItem;

				foreach(XmlNode curNode in curItem.ChildNodes)
					if(Util.IsNodeMenuGroup(curNode))
					{
						XmlNode resultNode = FindMenuItemNode(curNode, MenuItemCondition);
						if(resultNode != null)
							return resultNode;
						break;
					}
			}                     

			return null;
		}

        ///<summary>
		/// Private delegate.
		///</summary>
		private delegate bool XmlNodeConditionDelegate(XmlNode node);                

		private MenuItem FindSelectedMenuItem()
		{                                                   			
			return MenuItemFromElement((XmlElement)FindSelectedMenuItemNode());			
		}
		
		private XmlNode FindSelectedMenuItemNode()
		{                                                   			
			return FindMenuItemNode(TopGroupNode, new XmlNodeConditionDelegate(this.IsSelectedMenuItem));			
		}
			
		internal bool IsSelectedMenuItem(XmlNode menuItemNode)
		{    
			bool checkForTrue = true;
			// The attribute is written as "True" by SetSelectedAttributes; Boolean.Parse accepts
			// either letter case but throws on any other text.
			return (menuItemNode.Attributes["IsSelected"] != null && Boolean.Parse(menuItemNode.Attributes["IsSelected"].Value) == checkForTrue);
		}
		
		private MenuItem FindForceHighlightedMenuItem()
		{                                                   			
			return MenuItemFromElement((XmlElement)FindForceHighlightedMenuItemNode());			
		}
		
		private XmlNode FindForceHighlightedMenuItemNode()
		{                                                   			
			return FindMenuItemNode(TopGroupNode, new XmlNodeConditionDelegate(this.IsForceHighlightedMenuItem));			
		}
			
		internal bool IsForceHighlightedMenuItem(XmlNode menuItemNode)
		{    
			bool checkForTrue = true;
			// Same test as IsSelectedMenuItem, for the force-highlight attribute.
			return (menuItemNode.Attributes["IsForceHighlighted"] != null && Boolean.Parse(menuItemNode.Attributes["IsForceHighlighted"].Value) == checkForTrue);
		}	

		///<summary>
		/// Determines the current item by comparing the current URL and the MenuItem URL
		/// properties.
		///</summary>
		private MenuItem FindCurrentMenuItem()  
		{
			// The best-match state is reset on every call, so an earlier search cannot leak into
			// this one.
			bestMatchItemNode = null;
			bestMatchQueryIdentical = false;
			bestMatchQueryParamsMatched = -1;

			// The search covers only the rendered subtree under StartGroupNode.
			if(!Util.IsNodeMenuGroup(StartGroupNode))
				return null;

			// The search records its result in the best-match fields rather than returning it.
			SearchForCurrentMenuItem(StartGroupNode);

			return MenuItemFromElement((XmlElement)bestMatchItemNode);
		}
				
		///<summary>
		/// Search the menu structure for the menu item that best matches the current query.
		///</summary>
		private void SearchForCurrentMenuItem(XmlNode currentGroup)
		{
			foreach(XmlNode curItem in currentGroup.ChildNodes)
			{
				if(Util.IsNodeMenuItem(curItem))
				{					
					UpdateBestMatch(curItem);

					// An identical match ends the whole search; the flag is how inner recursion
					// tells outer loops to stop.
					if(bestMatchQueryIdentical)
						return;
                  
					foreach(XmlNode curGroup in curItem.ChildNodes)
					{
						if(Util.IsNodeMenuGroup(curGroup))
						{					
							SearchForCurrentMenuItem(curGroup);

							// Only the first subgroup is searched. An identical match found inside
							// it returns at once; otherwise the loop moves to the next item.
							if(!bestMatchQueryIdentical)								
								break;							
							else						
								return;
						}
					}
				}
			}
		}

		///<summary>
		/// Update the "best match" variables.
		///</summary>
		private void UpdateBestMatch(XmlNode givenItem)
		{                
			// Scores one item against the request. An exact query match wins outright. Otherwise,
			// with current "list.aspx?cat=2&page=3", the item "list.aspx?cat=2" matches one
			// parameter, while "list.aspx?cat=5" is not a subset and is ignored.
			if(bestMatchQueryIdentical)
				return;

			string givenUrlRaw = MenuItemRedirectURL(givenItem);

			// Items without a URL never match.
			if(givenUrlRaw == null || givenUrlRaw == "")
				return;
                        
			// A relative item URL is resolved against the current request; an absolute one is used
			// as it stands.
			Uri givenUri = new Uri(Context.Request.Url, givenUrlRaw);
			
			// Paths compare case-insensitively, and a query-only URL such as "?cat=2" counts as
			// the current page.
			bool pagesAreIdentical = Context.Request.Url.AbsolutePath.ToLower() == givenUri.AbsolutePath.ToLower() || givenUrlRaw.StartsWith("?");
			
			if(!pagesAreIdentical)
				return;

			// The raw query texts are compared, so "a=1&b=2" and "b=2&a=1" are not identical; such
			// cases fall through to the subset test below.
			if(givenUri.Query.TrimStart(new char[] {'?'}) == Context.Request.Url.Query.TrimStart(new char[] {'?'}))
			{
				bestMatchItemNode = givenItem;
				bestMatchQueryIdentical = true;
				bestMatchQueryParamsMatched = -1;
				return;
			}

			NameValueCollection currentQueryString = Context.Request.QueryString;

			// Once a match covers every current parameter, no partial match can beat it.
			if(bestMatchQueryParamsMatched == currentQueryString.Count)
				return;

			NameValueCollection givenNameValueCollection = TokenizeQuery(givenUri.Query.TrimStart(new char[] {'?'}));

			// An item with more parameters than the request cannot be a subset of it.
			if(currentQueryString.Count < givenNameValueCollection.Count)
				return;

			// A new partial match must cover strictly more parameters, so on ties the earlier item
			// in document order stays.
			if(givenNameValueCollection.Count <= bestMatchQueryParamsMatched)
				return;

			if(IsSubset(givenNameValueCollection, currentQueryString))
			{
				bestMatchItemNode = givenItem;
				bestMatchQueryIdentical = false;
				bestMatchQueryParamsMatched = givenNameValueCollection.Count;
			}
		}                       

		///<summary>
		/// Determine whether the given URL is equivalent to the current one. Useful for determining if a redirect is needed.
		///</summary>
		internal bool IsEquivalentToCurrentURL(string givenUrlRaw)
		{
			// Equivalent means the same page, and either the same query text or the same parameter
			// count with every item value matching. "page.aspx?b=2&a=1" is equivalent to the
			// current "page.aspx?a=1&b=2".
			if(givenUrlRaw == null || givenUrlRaw == "")
				return false;
                        
			Uri givenUri = new Uri(Context.Request.Url, givenUrlRaw);
			
			bool pagesAreIdentical = Context.Request.Url.AbsolutePath.ToLower() == givenUri.AbsolutePath.ToLower() || givenUrlRaw.StartsWith("?");
			
			if(!pagesAreIdentical)            
				return false;
						
			if(givenUri.Query.TrimStart(new char[] {'?'}) == Context.Request.Url.Query.TrimStart(new char[] {'?'}))				
				return true;
						
			NameValueCollection currentQueryString = Context.Request.QueryString;
			NameValueCollection givenNameValueCollection = TokenizeQuery(givenUri.Query.TrimStart(new char[] {'?'}));			

			if(currentQueryString.Count != givenNameValueCollection.Count)
				return false;

            return IsSubset(givenNameValueCollection, currentQueryString);
		}

		///<summary>
		/// This seems to be the only way to preserve query string order.
		///</summary>
		private NameValueCollection TokenizeQuery(string queryString)
		{
			NameValueCollection result = new NameValueCollection();

			// Splits on both separators and pairs the tokens in sequence. "a=1&b=2" gives a, 1, b,
			// 2, so a=1 and b=2. An odd trailing token is dropped, and tokens are kept as they
			// appear in the URL text.
			string[] qElements = queryString.Split( new char[] {'&', '='} );
			for(int i=0; i+2<=qElements.Length; i+=2)
				result.Add(qElements[i], qElements[i+1]);

			return result;
		}

		///<summary>
		/// Determines whether the specified set is a subset of the other specified set. (NameValueCollection is comparable to a set.)
		///</summary>
		private bool IsSubset(NameValueCollection subset, NameValueCollection superset)
		{
			foreach(string key in subset.AllKeys)
			{               
				// Each key of the subset must map to the same string in the superset; a key
				// missing there reads as null and fails unless the subset value is null too. An
				// empty subset passes.
				if(subset[key] != superset[key])
					return false;
			}

			return true;			
		}	 

		///<summary>
		/// Resolve a relative URL based on the current file's location and the BaseURL property.
		///</summary>
		internal string MenuItemRedirectURL(XmlNode itemNode)
		{
			// A missing URL attribute yields null, which RedirectURL passes through.
			string givenUrlRaw = itemNode.Attributes["URL"] != null ? itemNode.Attributes["URL"].Value : null;
			return RedirectURL(BaseURL, givenUrlRaw);
		}

		///<summary>
		/// A Redirect URL resolver. Resolves ~ to application root.
		///</summary>
		internal string RedirectURL(string baseUrl, string url)
		{
			if(url == null)
				return null;
			
			string result;

			// BaseURL prefixes every URL except those containing "://". With BaseURL "~/docs/" and
			// URL "intro.aspx", the result "~/docs/intro.aspx" is then resolved by ResolveTilde.
			if(baseUrl == null || IsUrlAbsolute(url))
				result = url;
			else
				result = baseUrl + url;

			return ResolveTilde(result);
		}
        
		///<summary>
		/// Resolves ~ in URLs to application root.
		///</summary>
		internal string ResolveTilde(string url)
		{
			if(url == null)
				return null;

			// Only a leading "~/" is resolved; other URLs are returned unchanged.
			if(!url.StartsWith("~/"))
				return url;

			// From a page at "sub/page.aspx", "~/docs/intro.aspx" becomes "../docs/intro.aspx".
			return RelativePathUpToAppRoot() + url.Substring(2);            
        }

		private bool IsUrlAbsolute(string url)
		{
			// Any URL containing "://" counts as absolute.
			return url.IndexOf("://") >= 0;
		}

		///<summary>
		/// Build relative path upto the app root.
		///</summary>
		private string RelativePathUpToAppRoot()
		{
			// The result is relative to the requesting page's folder, so URLs built from it are
			// meant for output to that page only.
			string result = "";

			// The physical path relative to the application root, split on the directory separator,
			// gives one "../" per folder. Example: "sub/dir/page.aspx" has 3 parts, so depth is 2 and
			// the result is "../../".
			string currentPath = Context.Request.PhysicalPath.Replace(Context.Request.PhysicalApplicationPath, "");
			int depth = currentPath.Split(new char[] {Path.DirectorySeparatorChar}).Length-1;
			for(int i=0; i<depth; i++)
				result += "../";

			return result;
		}

		private bool warn()
		{
			return false;
		}
	}
}
