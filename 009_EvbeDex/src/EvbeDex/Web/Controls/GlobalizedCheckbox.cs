using System;
using System.Web.UI;
using System.Web.UI.WebControls;
using System.ComponentModel;

using EvbeDex.Common; 

namespace EvbeDex.Web.Controls {
	/// <summary>
	/// Represents a check box whose text comes from the globalized resources, in the same way as
	/// GlobalizedLabel.
	/// </summary>
	[ToolboxData("<{0}:GlobalizedCheckbox runat=server ResourceIDPage=\"\" />"), DefaultProperty("Text"), Designer(typeof(GlobalizedLabelDesigner))]
	public class GlobalizedCheckbox : CheckBox {
		protected internal String resourceID;
		protected internal bool pageLevel; 
		protected internal bool auto; 

		[DefaultValue(""), Bindable(true), Category("Appearance")]
		public String ResourceIDPage 
		{
			get { return pageLevel ? resourceID : ""; }
			set {
				if (value != null && value.Length > 0) {
					pageLevel		= true;
					resourceID		= value;
				}
			}
		}

		[Bindable(true), DefaultValue(""), Category("Appearance")]
		public String ResourceIDGlobal
		{
			get { return pageLevel ? "" : resourceID; }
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

		protected override void Render(HtmlTextWriter output)
		{
			// Checked state is posted back as usual; only the text is looked up on each render.
			if (resourceID != null && resourceID.Length > 0) {
				if (pageLevel) {
					String strPage		= GlobalizedLabel.PageName(this.Page);
					Text				= ResourceManager.GetGlobalResourceString(strPage + "_" + resourceID, strPage + "_");
				} else {
					Text				= ResourceManager.GetGlobalResourceString(resourceID);
				}
			} else if (auto) {
				String strPage			= GlobalizedLabel.PageName(this.Page);
				Text					= ResourceManager.GetGlobalResourceString(strPage + "_" + this.ID + "+", strPage + "_");
			}
			base.Render (output);
		}
	}	//	end class
}
