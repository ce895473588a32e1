/*
 * Wraps an XML menu definition in collection classes and helpers. MenuGroups walks the element
 * tree from the menu's top group and caches the MenuGroup elements it reaches in a list and an
 * ID-to-index table. MenuItems reads and edits the child nodes of one group element directly, so
 * its changes land in the shared XmlDocument at once. Both collections hand out a new wrapper over
 * the underlying element on each access. Util holds element-name tests and small script-string
 * helpers, and the licensing classes grant a license at design time, or at run time when
 * application state holds the expected key.
 */
using System;
using System.ComponentModel;
using System.ComponentModel.Design;
using System.Collections;
using System.Web;
using System.Web.UI;
using System.Web.UI.WebControls;
using System.Web.SessionState;

using System.Xml;
using System.Xml.Xsl;

using ALSARO.WebControls.Navigation;
using ALSARO.Licensing;

[assembly: System.Security.AllowPartiallyTrustedCallers()]

namespace ALSARO.WebControls.Navigation
{
	#region MenuGroups.cs

	/// <summary>
	/// Caches group elements, so it goes stale when the tree changes until UpdateGroups runs again.
	/// </summary>
	public class MenuGroups : ICollection
	{
		#region Property Accessors

		/// <summary>
		/// Looks the ID up in the table filled by AddGroup and wraps the element stored at that
		/// index. An unknown ID gives null.
		/// </summary>
		public MenuGroup this[string key] {
			get {
				if (_groupIDs.ContainsKey(key))
					return new MenuGroup((XmlElement)_groups[(int)(_groupIDs[key])], _menu);
				return null;
			}
		}

		/// <summary>
		/// Out-of-range indexes return null instead of throwing.
		/// </summary>
		public MenuGroup this[int index] {
			get {
				if (index >= 0 && index < _groups.Count)
					return new MenuGroup((XmlElement)_groups[index], _menu);
				return null;
			}
		}

		/// <summary>
		/// Clears both caches before rebuilding, so indexes and IDs always describe the same list.
		/// </summary>
		internal void UpdateGroups()
		{
			_groups.Clear();
			_groupIDs.Clear();
			AddMenuGroups(_menu.TopGroupNode);
		}

		/// <summary>
		/// Walks the tree depth-first, adding each group before the groups under its items. For
		/// each MenuItem child only the first MenuGroup child is followed, because of the break.
		/// Example: a top group whose item A holds G1, where an item of G1 holds G2, and whose item
		/// B holds G3, gives the order top, G1, G2, G3. A null start falls back to the TopGroup
		/// node and adds only that node.
		/// </summary>
		private void AddMenuGroups(XmlNode curGroupNode)
		{
			if (curGroupNode == null) {
				AddGroup(_menu.TopGroup.GroupNode);
				return;
			}

			if (Util.IsNodeMenuGroup(curGroupNode))
				AddGroup(curGroupNode);
			foreach (XmlNode childNode in curGroupNode.ChildNodes)
				if (Util.IsNodeMenuItem(childNode))
					foreach (XmlNode childOfChildNode in childNode.ChildNodes)
						if (Util.IsNodeMenuGroup(childOfChildNode)) {
							AddMenuGroups(childOfChildNode);
							break;
						}
		}

		private void AddGroup(XmlNode groupNode)
		{
			// The ID maps to Count - 1, the position just filled. Groups without an ID are listed
			// but cannot be found by key. A repeated ID makes Hashtable.Add throw after the node
			// is already in the list.
			_groups.Add(groupNode);
			
			string temp = (groupNode.Attributes["ID"] == null) ? null : groupNode.Attributes["ID"].Value;
			if (temp != null)
				_groupIDs.Add(temp, _groups.Count - 1);
		}

		#endregion

		#region Interface Implementation

		public int Count {
			get {
				return _groups.Count;
			}
		}
		
		public bool IsSynchronized {
			get {
				return _groups.IsSynchronized;
			}
		}

		public object SyncRoot {
			get {
				return _groups.SyncRoot;
			}
		}

		public void CopyTo(Array array, int index)
		{
            _groups.CopyTo( array, index );
		}

		public GroupEnumerator GetEnumerator()
		{
			return new GroupEnumerator(_menu, _groups);
		}
		
		System.Collections.IEnumerator IEnumerable.GetEnumerator()
		{
			return GetEnumerator();
		}

		#endregion

		#region Enumerator

		/// <summary>
		/// Shares the collection's live list and starts at -1. MoveNext advances and then compares
		/// with Count, so Current is valid only after a true result.
		/// </summary>
		public class GroupEnumerator :  System.Collections.IEnumerator
		{
			private int index;
			private ASPnetMenu _menu;
			private ArrayList _groups;

			public GroupEnumerator( ASPnetMenu menu, ArrayList groups )
			{
				_menu = menu;
				_groups = groups;
				index = -1;
			}

			public void Reset()
			{
				index = -1;
			}
		
			public bool MoveNext()
			{
				index++;
				return (index < _groups.Count);
			}

			public MenuGroup Current {
				get {
					return new MenuGroup((XmlElement)_groups[index], _menu);
				}
			}
			
			object IEnumerator.Current {
				get {
					return Current;
				}
			}
			
		}

		#endregion

		#region Implementation

		public MenuGroups(ASPnetMenu Menu)
		{
			_menu = Menu;
			_groups = new ArrayList();
			_groupIDs = new Hashtable();
			this.UpdateGroups();
		}

		private ASPnetMenu _menu;
		private ArrayList _groups;
		private Hashtable _groupIDs;

		#endregion
	}

	#endregion

	#region MenuItems.cs

	/// <summary>
	/// Keeps no cache: every member reads the group element's ChildNodes. Positions count every
	/// child node, so they match item positions only when the group holds nothing but MenuItem
	/// elements.
	/// </summary>
	public class MenuItems : ICollection
	{
		#region Property Accessors
		
		public MenuItem this[string key] {
			get { 
				XmlElement childElem = FindChildByID(key);
				if (childElem != null)
					return MenuItemFromChildNode(childElem);
				return null;
			}
		}

		public MenuItem this[int index] {
			get { 
				if (index >= 0 && index < _parentGroup.GroupNode.ChildNodes.Count)
					return MenuItemFromChildNode(_parentGroup.GroupNode.ChildNodes[index]);
				return null;
			}
		}

		#endregion

		#region API

		/// <summary>
		/// Creates the element through the group's OwnerDocument so it belongs to the same
		/// document, then appends it last.
		/// </summary>
		public MenuItem Add()
		{
			XmlElement newItem = _parentGroup.GroupNode.OwnerDocument.CreateElement("MenuItem");
			_parentGroup.GroupNode.AppendChild(newItem);
			return MenuItemFromChildNode(newItem);
		}

		/// <summary>
		/// Accepts 0 through Count inclusive. Count means append and goes to Add, because
		/// InsertBefore needs an existing node to go in front of. With 3 children, AddAt(1) inserts
		/// ahead of the second child, AddAt(3) appends, and AddAt(4) returns null.
		/// </summary>
		public MenuItem AddAt(int index)
		{
			if (index < 0 || index > _parentGroup.GroupNode.ChildNodes.Count)
				return null;
			if (index == _parentGroup.GroupNode.ChildNodes.Count)
				return this.Add();
			
			XmlElement newItem = _parentGroup.GroupNode.OwnerDocument.CreateElement("MenuItem");
			XmlElement insertBeforeThis = (XmlElement)_parentGroup.GroupNode.ChildNodes[index];
			_parentGroup.GroupNode.InsertBefore(newItem, insertBeforeThis);
			return MenuItemFromChildNode(newItem);
		}

		/// <summary>
		/// ChildNodes is live and shifts after each removal, so the first node is removed Count
		/// times. The limit is read once because Count drops as nodes go.
		/// </summary>
		public void Clear()
		{
			int limit = this.Count;
			for (int i = 0; i < limit; i++)
				this.Remove(0);
		}

		/// <summary>
		/// Removes only the first child whose ID matches. An unknown key does nothing.
		/// </summary>
		public void Remove(string key)
		{
			XmlElement childElem = FindChildByID(key);
			if (childElem != null)
				_parentGroup.GroupNode.RemoveChild(childElem);
		}

		public void Remove(int index)
		{
			if (index >= 0 && index < _parentGroup.GroupNode.ChildNodes.Count)
				_parentGroup.GroupNode.RemoveChild(_parentGroup.GroupNode.ChildNodes[index]);
		}

		#endregion

		#region Enumerator

		public class ItemEnumerator :  System.Collections.IEnumerator
		{
			private int index;
			private ASPnetMenu _menu;
			private MenuGroup  _parentGroup;
			private XmlNodeList _items;

			public ItemEnumerator( MenuGroup parentGroup, ASPnetMenu menu )
			{
				_menu = menu;
				_parentGroup = parentGroup;
				_items = parentGroup.GroupNode.ChildNodes;
				index = -1;
			}

			public void Reset()
			{
				index = -1;
			}
		
			public bool MoveNext()
			{
				index++;
				return (index < _items.Count);
			}

			public MenuItem Current {
				get {
					return new MenuItem((XmlElement)_items[index], _parentGroup, _menu);
				}
			}
			
			object IEnumerator.Current {
				get {
					return Current;
				}
			}
		}

		#endregion
		
		#region Interface Implementation

		public int Count {
			get {
				return _parentGroup.GroupNode.ChildNodes.Count;
			}
		}
		
		public bool IsSynchronized {
			get {
				return true;
			}
		}

		public object SyncRoot {
			get {
				return null;
			}
		}

		/// <summary>
		/// Writes one new MenuItem wrapper per child node at array[index + i], so the array needs
		/// Count free slots from index.
		/// </summary>
		public void CopyTo(Array array, int index)
		{
			for (int i = 0; i < _parentGroup.GroupNode.ChildNodes.Count; i++)
				array.SetValue(this.MenuItemFromChildNode(_parentGroup.GroupNode.ChildNodes[i]), i + index);
		}

		public ItemEnumerator GetEnumerator()
		{
			return new ItemEnumerator(_parentGroup, _menu);
		}
		
		System.Collections.IEnumerator IEnumerable.GetEnumerator()
		{
			return GetEnumerator();
		}
		
		#endregion

		#region Implementation

		/// <summary>
		/// Every MenuItem handed out shares this one MenuGroup wrapper as its parent group.
		/// </summary>
		public MenuItems(XmlElement GroupNode, ASPnetMenu Menu)
		{
			_menu = Menu;
			_parentGroup = new MenuGroup(GroupNode, Menu);
		}

		private MenuItem MenuItemFromChildNode(XmlNode childNode)
		{
			return new MenuItem((XmlElement)childNode, _parentGroup, _menu);
		}

		/// <summary>
		/// Compares the ID attribute exactly, skips children without one, and returns the first
		/// match.
		/// </summary>
		private XmlElement FindChildByID(string ItemID)
		{
			foreach (XmlNode childNode in _parentGroup.GroupNode.ChildNodes) {
				if (childNode.Attributes["ID"] != null && childNode.Attributes["ID"].Value == ItemID)
					return (XmlElement)childNode;
			}
			return null;
		}
		
		private MenuGroup _parentGroup;
		private ASPnetMenu _menu;

		#endregion
	}

	#endregion

	#region MenuItemSelectedEventArgs.cs

	public class MenuItemSelectedEventArgs : EventArgs
	{
		public string ItemID;
		public MenuItem Item;
	}

	#endregion

	#region Util.cs

	class Util
	{
		#region API

		/// <summary>
		/// The test is case-sensitive and requires an element node, so text, whitespace and comment
		/// nodes never match. A null node gives false.
		/// </summary>
		public static bool IsNodeMenuGroup(XmlNode node)
		{
			return (node != null && node.NodeType == XmlNodeType.Element && node.Name == "MenuGroup");
		}

		public static bool IsNodeMenuItem(XmlNode node)
		{
			return (node != null && node.NodeType == XmlNodeType.Element && node.Name == "MenuItem");
		}

		public static bool IsNodeMenuData(XmlNode node)
		{
			return (node != null && node.NodeType == XmlNodeType.Element && node.Name == "MenuData");
		}

		public static bool GroupNodeContainsItems(XmlNode groupNode)
		{
			foreach (XmlNode childNode in groupNode.ChildNodes)
				if (IsNodeMenuItem(childNode))
					return true;
			return false;
		}

		public static bool ItemNodeHasSubgroup(XmlNode itemNode)
		{
			foreach (XmlNode childNode in itemNode.ChildNodes)
				if (IsNodeMenuGroup(childNode))
					return true;
			return false;
		}

		public static XmlNode FindChildGroupNode(XmlNode node)
		{
			foreach (XmlNode childNode in node.ChildNodes)
				if (IsNodeMenuGroup(childNode))
					return childNode;
			return null;
		}

		public static XmlNode FindChildMenuDataNode(XmlNode node)
		{
			foreach (XmlNode childNode in node.ChildNodes)
				if (IsNodeMenuData(childNode))
					return childNode;
			return null;
		}

		/// <summary>
		/// A null string becomes the script keyword null. Anything else is wrapped in single quotes
		/// as it stands.
		/// </summary>
		public static string JavaScriptLiteral(string str)
		{
			if (str == null)
				return "null";
			else
				return "'" + str + "'";
		}
		
		/// <summary>
		/// Takes off a closing ")" or ");", drops every trailing ", null", then restores the
		/// closing text. Example: "f('a', null, null);" becomes "f('a'" plus ");", giving
		/// "f('a');". A null in the middle, as in "f(null, 'b')", stays.
		/// </summary>
		public static string StripTrailingNullParameters(string functionCall)
		{
			string suffix = "";
			if (functionCall.EndsWith(")")) {
				suffix = ")";
				functionCall = functionCall.Substring(0, functionCall.Length - suffix.Length);
			} else if (functionCall.EndsWith(");")) {
				suffix = ");";
				functionCall = functionCall.Substring(0, functionCall.Length - suffix.Length);
			}

			int i = ", null".Length;
			while (functionCall.EndsWith(", null"))
				functionCall = functionCall.Substring(0, functionCall.Length - i);
			return functionCall + suffix;
		}

		#endregion

		#region Script Helpers

		/// <summary>
		/// The CDATA markers sit behind script line comments, so XML parsers treat the script as
		/// character data while the script engine ignores the markers.
		/// </summary>
		public static string ScriptBegin = "<script language=\"javascript\" type=\"text/javascript\">\n//<![CDATA[\n";
		public static string ScriptEnd = "\n//]]>\n</script>\n";

		#endregion
	}

	#endregion
}

namespace ALSARO.Licensing
{
	#region LicenseProvider.cs

    /// <summary>
    /// At design time a license is always granted. At run time the value stored under
    /// ASPnetMenuLicenseKey in the current application state must equal strAppKey exactly;
    /// otherwise null is returned.
    /// </summary>
    public class LicenseProvider : System.ComponentModel.LicenseProvider
	{

        const string strAppKey = "This edition of ASP.NET Menu is licensed for the EvbeDex application only.";

		public override System.ComponentModel.License GetLicense(System.ComponentModel.LicenseContext context, Type type, object instance, bool allowExceptions)
		{
            // If we're at design-time, just return a new license
            if (context.UsageMode == System.ComponentModel.LicenseUsageMode.Designtime)
            {
                return new License(this, "The App");
            }
            else
            {
                // At runtime, compare the key stored in application state
                // with the expected key.
                string key;
                {
                    HttpContext ctx = HttpContext.Current;
                    key = (string)ctx.Application["ASPnetMenuLicenseKey"];
                    if (strAppKey == key)
                    {
                        return new License(this, "The App");
                    }
                }
                return null;
            }
		}
	}


    /// <summary>
    /// Stores the provider and a key string. Dispose releases nothing.
    /// </summary>
    public class License : System.ComponentModel.License
    {
        private LicenseProvider owner;
        private string key;

        public License( LicenseProvider owner, string key )
        {
            this.owner = owner;
            this.key = key;
        }


        public override string LicenseKey
        {
            get { return key; }
        }


        public override void Dispose() 
        {
        }
    }

	#endregion
}
