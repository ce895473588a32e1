/*
 * Renders one menu group. At construction it works out which CSS class applies, from the selection
 * state or the forced-highlight state. Render hands output to the horizontal or vertical routine
 * that a subclass supplies. useDefaultStyle checks whether any custom styling is in play and, when
 * none is, flags the whole menu to use its default style.
 */
using System.Web;
using System.Web.SessionState;
using System.Web.UI;
using System.Web.UI.WebControls;
using System.Web.UI.HtmlControls;
using System.Xml;

namespace ALSARO.WebControls.Navigation
{
	abstract class MenuGroupRenderBase : MenuGroup
	{
		#region API

		public abstract void RenderHorizontal(HtmlTextWriter output);
        public abstract void RenderVertical(HtmlTextWriter output);
        public abstract void RenderStart(HtmlTextWriter output);
        public abstract void RenderEnd(HtmlTextWriter output);
		public abstract void RenderItem(HtmlTextWriter output, XmlNode itemNode);

		#endregion

		#region Public Properties

		public override string CssClass {			
			get {
	            return this._CssClass;
			}
		}      

		#endregion

		#region Public Methods

		/// <summary>
		/// Matching is case-sensitive. Any other value, null included, falls through to vertical
		/// rendering.
		/// </summary>
		public void Render(HtmlTextWriter output)
		{
			switch (this.Orientation)
			{
			case "horizontal":
				this.RenderHorizontal(output);
				break;

			case "vertical":
				this.RenderVertical(output);
				break;

			default:
				this.RenderVertical(output);
				break;
			}	
		}

		#endregion

		#region Helpers

		/// <summary>
		/// Any menu default class, a group class, or a CssClass or Image attribute on one of the
		/// group's MenuItem elements makes the result false. A true result also sets
		/// Menu.useDefaultStyle, which this method never resets, so one plain group marks the whole
		/// menu.
		/// </summary>
		protected bool useDefaultStyle()
		{
			bool usesDefaultStyle = true;

			if (Menu.DefaultGroupCssClass != null || Menu.DefaultItemCssClass != null || this.CssClass != null)
				usesDefaultStyle = false;
			for (int i = 0; i < GroupNode.ChildNodes.Count; i++) {
 				if (Util.IsNodeMenuItem(GroupNode.ChildNodes[i])) {
					if (GroupNode.ChildNodes[i].Attributes["CssClass"] != null || 
						GroupNode.ChildNodes[i].Attributes["Image"] != null) 
					{
						usesDefaultStyle = false;
					}
				}
			}

			if (usesDefaultStyle)
				Menu.useDefaultStyle = true;
			return usesDefaultStyle;
		}

		#endregion
		
		#region Implementation

		/// <summary>
		/// Runs once in the constructor, so the class reflects the selection at that moment. When
		/// the menu has a force-highlighted item, the forced flags replace the real selection.
		/// </summary>
		private void AssignPropertyValues()
		{
			if (Menu.ForceHighlightedItem != null) {
				this.groupIsSelected = this.IsForceHighlighted;
				this.groupOrItsChildIsSelected = (this.IsForceHighlighted || this.IsChildForceHighlighted);
			} else {
				this.groupIsSelected = this.IsSelected;
				this.groupOrItsChildIsSelected = (this.IsSelected || this.IsChildSelected);
			}

			_CssClass = this.ActivePropertyValue(this.SelectedCssClass, this.ChildSelectedCssClass, base.CssClass);
		}

		/// <summary>
		/// Priority runs selected, then child-selected, then default, and each value is taken only
		/// if it is not null. Example: a selected group with no SelectedCssClass but with a
		/// ChildSelectedCssClass gets the child-selected class, because being selected also sets
		/// the path flag.
		/// </summary>
		private string ActivePropertyValue(string selectedValue, string childSelectedValue, string defaultValue)
		{
			if (!this.Menu.HighlightSelectedPath)
				return defaultValue;

			if (this.groupIsSelected && (selectedValue != null))
				return selectedValue;

			if (this.groupOrItsChildIsSelected && (childSelectedValue != null))
				return childSelectedValue;

			return defaultValue;
		}


		#endregion

		#region Construction

		public MenuGroupRenderBase(XmlElement node, ASPnetMenu menu)
			: base(node, menu) 
		{ 
			this.AssignPropertyValues();
		}

		#endregion

		#region Variables

		// These are needed for the ActivePropertyValue method.
		// The values are assigned in the AssignPropertyValues method.
		private bool groupIsSelected;
		private bool groupOrItsChildIsSelected;

		private string _CssClass;
		#endregion
	}
}
