/*
 * A hyperlink whose text comes from ResourceManager at render time, keyed in one of three ways. A
 * page-level resource ID is prefixed with the page type name; a global resource ID is used as is;
 * in auto mode the key is the control ID plus '+', prefixed with the page type name.
 * ResourceIDPage and ResourceIDGlobal share one resourceID field, and the last non-empty
 * assignment decides its kind. When the page's base type is System.Web.UI.TemplateControl, a
 * placeholder is written instead of a lookup.
 */
using System;
using System.Web;
using System.Web.SessionState;
using System.Web.UI;
using System.Web.UI.WebControls;
using System.Web.UI.HtmlControls;
using System.ComponentModel.Design;
using System.ComponentModel;

using EvbeDex.Common; 

namespace EvbeDex.Web.Controls {
	/// <summary>
	/// Represents a globalized HTML hyperlink element.
	/// </summary>
	[ToolboxData("<{0}:GlobalizedHyperLink runat=server ResourceIDPage=\"\" />"), DefaultProperty("Text"), Designer(typeof(GlobalizedLabelDesigner))]
	public class GlobalizedHyperLink : HyperLink {
		protected internal bool pageLevel; 
		protected internal String resourceID;
		protected internal bool auto; 

		public GlobalizedHyperLink() 
		{
			this.EnableViewState	= false;
		}

		[DefaultValue(""), Bindable(true), Category("Appearance")]
		public String ResourceIDPage 
		{
			get { 
				if (pageLevel) return resourceID;
				return ""; 
			}
			set {
				// A null or empty value leaves both the stored ID and its kind unchanged.
				if (value != null && value.Length > 0) {
					pageLevel		= true;
					resourceID		= value;
				}
			}
		}

		[Bindable(true), DefaultValue(""), Category("Appearance")]
		public String ResourceIDGlobal
		{
			get {
				if (!pageLevel)
					return resourceID;
				return "";
			}
			set {
				if (value != null && value.Length > 0) {
					pageLevel		= false;
					resourceID		= value;
				}
			}
		}
		[Bindable(true), Category("Appearance"), DefaultValue("false")]
		public bool Auto
		{
			get { return auto; }
			set { auto = value; }
		}

		public static String BaseNamespace = "SMWeb05."; 

		protected override void Render(HtmlTextWriter output)
		{
			if (resourceID != null && resourceID.Length > 0) {
				if (pageLevel) {
					String strBase		= BaseNamespace;
					// This is the page class's base type, with the BaseNamespace prefix stripped.
					// For example, SMWeb05.Orders.List becomes Orders.List, giving the key
					// Orders.List_<resourceID>.
					String strPage		= this.Page.GetType().BaseType.ToString();
					if (strPage.StartsWith(strBase))
						strPage			= strPage.Substring(strBase.Length);
					if (strPage == "System.Web.UI.TemplateControl") {
						output.Write("<div style=\"border: 1px solid black; background-color:cyan; color: black\">[<i>$" + resourceID + "</i>]</div>");
					} else {
						Text			= ResourceManager.GetGlobalResourceString(strPage + "_" + resourceID, strPage + "_");
						base.Render (output);
					}
				} else {
					String strPage		= this.Page.GetType().BaseType.ToString();
					if (strPage == "System.Web.UI.TemplateControl") {
						output.Write("<div style=\"border: 1px solid black; background-color:cyan; color: black\">[<i>" + resourceID + "</i>]</div>");
					} else {
						Text			= ResourceManager.GetGlobalResourceString(resourceID);
						base.Render (output);
					}
				}
			} else if (auto) {
				String strBase			= BaseNamespace;
				String strPage			= this.Page.GetType().BaseType.ToString();
				if (strPage.StartsWith(strBase))
					strPage				= strPage.Substring(strBase.Length);
				if (strPage == "System.Web.UI.TemplateControl") {
					output.Write(this.ID);
				} else {
					String strKey		= this.ID + "+";
					// For example, ID lnkSave on page Orders.List gives the key
					// Orders.List_lnkSave+.
					Text				= ResourceManager.GetGlobalResourceString(strPage + "_" + strKey, strPage + "_");
					base.Render (output);
				}
			} else {
				// With no resource ID and auto off, the assigned Text is shown, or the control ID
				// when Text is empty.
				if (Text.Length > 0) {
					base.Render (output);
				} else {
					Text				= this.ID;
					base.Render (output);
				}
			}
		}
	}	//	end class
}
