/*
 * Looks up the label's text in the global resources on each render. A page-level ID gets the
 * page's class name and "_" put in front, a global ID is used as it is, and Auto builds the key
 * from the page name and the control ID. Both resource setters share resourceID, and pageLevel
 * tells which kind it holds. View state is turned off.
 */
using System;
using System.Web;
using System.Web.UI;
using System.Web.UI.WebControls;
using System.ComponentModel;

using EvbeDex.Common; 

namespace EvbeDex.Web.Controls {
	/// <summary>
	/// Represents a globalized HTML label element.
	/// </summary>
	[ToolboxData("<{0}:GlobalizedLabel runat=server ResourceIDPage=\"\" />"), DefaultProperty("Text"), Designer(typeof(GlobalizedLabelDesigner))]
	public class GlobalizedLabel : Label {
		protected internal bool pageLevel; 
		protected internal String resourceID;
		protected internal bool auto; 

		public GlobalizedLabel() 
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
				// Null or empty values are ignored, so they neither clear the ID nor switch its
				// kind.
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

		/// <summary>
		/// Removed from the front of the page's type name; for example, "SSWeb.Admin.frmSites"
		/// becomes "Admin.frmSites".
		/// </summary>
		public static String BaseNamespace = "SSWeb."; 

		/// <summary>
		/// The page's code-behind class name without BaseNamespace, e.g. "Admin.frmSites".
		/// </summary>
		protected internal static String PageName(Page page)
		{
			// BaseType is used because an ASP.NET page runs as a class that the runtime generates
			// from the code-behind class.
			String strPage		= page.GetType().BaseType.ToString();
			if (strPage.StartsWith(BaseNamespace))
				strPage			= strPage.Substring(BaseNamespace.Length);
			return strPage;
		}

		protected override void Render(HtmlTextWriter output)
		{
			if (resourceID != null && resourceID.Length > 0) {
				if (pageLevel) {
					String strPage		= PageName(this.Page);
					Text				= ResourceManager.GetGlobalResourceString(strPage + "_" + resourceID, strPage + "_");
				} else {
					Text				= ResourceManager.GetGlobalResourceString(resourceID);
				}
			} else if (auto) {
				String strPage			= PageName(this.Page);
				// For example, page "Admin.frmSites" with ID "lblName" gives the key
				// "Admin.frmSites_lblName+".
				Text					= ResourceManager.GetGlobalResourceString(strPage + "_" + this.ID + "+", strPage + "_");
			} else if (Text.Length == 0) {
				// With no resource and Auto off, an empty label shows its ID.
				Text					= this.ID;
			}
			base.Render (output);
		}
	}	//	end class
}
