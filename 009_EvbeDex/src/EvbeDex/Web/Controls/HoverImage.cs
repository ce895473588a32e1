/*
 * Renders an Image inside a private HyperLink whose mouse events swap the image's src through a
 * client script function registered in OnLoad. OnLoad copies NavigateUrl to the link and registers
 * that swap function. Render resolves "~/" in the normal and hover URLs to the application path.
 * It wires over/out/down/up handlers when ImageUrlOver is set and an onclick call when
 * TrackInGoogleAs is set, then writes the link's begin tag, the image and the link's end tag.
 * SetJavascript adds a preload script once per instance.
 */
using System;
using System.ComponentModel;
using System.Web;
using System.Web.UI;
using System.Web.UI.HtmlControls;
using System.Web.UI.WebControls;

namespace EvbeDex.Web.Controls
{
	public class HoverImage : Image
	{
		#region Private Variables

		/// <summary>
		/// This flag limits SetJavascript to one run per control instance.
		/// </summary>
		private bool JavascriptIsSet = false;
		private HyperLink hl = new HyperLink();
		private string _ImageUrlOver = "";
		private string _TrackInGoogleAs = "";
		private string _NavigateUrl = "";

		#endregion

		#region Public Properties

		[DefaultValue(""), Bindable(true), Category("Appearance")]
		public string ImageUrlOver
		{
			get
			{
				return _ImageUrlOver;
			}
			set
			{
				// Null is stored as an empty string, so Render can read Length without a null
				// check.
				if (value == null)
				{
					_ImageUrlOver = "";
					return;
				}
				_ImageUrlOver = value;
			}
		}

		[Category("Functionality"), DefaultValue(""), Bindable(true)]
		public string TrackInGoogleAs
		{
			get
			{
				return _TrackInGoogleAs;
			}
			set
			{
				if (value == null)
				{
					_TrackInGoogleAs = "";
					return;
				}
				_TrackInGoogleAs = value;
			}
		}

		[Category("Functionality"), DefaultValue(""), Bindable(true)]
		public string NavigateUrl
		{
			get
			{
				return _NavigateUrl;
			}
			set
			{
				if (value == null)
					_NavigateUrl = "";
				else
					_NavigateUrl = value;
				//Reinforce value on hl because Load may have already occurred
				if (hl != null)
					hl.NavigateUrl = _NavigateUrl;
			}
		}
		
		#endregion

		#region Overrides

		protected override void OnInit(EventArgs e)
		{
			base.OnInit(e);
		}

		protected override void OnLoad(EventArgs e)
		{
			hl.NavigateUrl = _NavigateUrl;

			// The registered function takes (element id, image URL) argument pairs and sets each
			// element's src. The mouse handlers built in Render call it by this name.
			Page.ClientScript.RegisterClientScriptBlock(GetType(),"f4FAEAD1DF21B4d25955",
					@"
function f4FAEAD1DF21B4d25955() { 
    if (document.images) {
		for (var i = 0; i < f4FAEAD1DF21B4d25955.arguments.length; i += 2) {
			document.getElementById(f4FAEAD1DF21B4d25955.arguments[i]).src = f4FAEAD1DF21B4d25955.arguments[i + 1];
		}
	}
}
",true);

			base.OnLoad(e);
		}

		protected override void OnPreRender(EventArgs e)
		{
			base.OnPreRender(e);
		}
		
		protected override void Render(HtmlTextWriter writer)
		{
			string hover = _ImageUrlOver;
			string usual = ImageUrl;
			// In design mode "~/" is kept, so the replaces below leave URLs unchanged. Otherwise
			// an application path of "/app" becomes "/app/", turning "~/img/a.gif" into
			// "/app/img/a.gif".
			string appPath = "~/";
			if (!DesignMode)
			{                
                appPath = Page.Request.ApplicationPath;
			}
			if (appPath.Length == 0 || !(appPath.EndsWith("/")))
				appPath += "/";
            hover = hover.Replace("~/", appPath);
            usual=usual.Replace("~/",appPath);
            if (hover.Length > 0)
			{
				SetJavascript(hover);
                // Over, down and up show the hover image, while out restores the normal one. The
                // image's ClientID is the element id the script looks up.
                hl.Attributes["onmouseover"] = "f4FAEAD1DF21B4d25955('" + this.ClientID + "', '" + hover + "'); return true;";
                hl.Attributes["onmouseout"] = "f4FAEAD1DF21B4d25955('" + this.ClientID + "', '" + usual + "'); return true;";
                hl.Attributes["onmousedown"] = "f4FAEAD1DF21B4d25955('" + this.ClientID + "', '" + hover + "'); return true;";
                hl.Attributes["onmouseup"] = "f4FAEAD1DF21B4d25955('" + this.ClientID + "', '" + hover + "'); return true;";
			}

			if (TrackInGoogleAs.Length > 0)
			{
				// Clicking the link calls a client-side urchinTracker function with this label.
				hl.Attributes["onclick"] = "javascript:urchinTracker('" + TrackInGoogleAs + "');";
			}

			// The image is written between the link's begin and end tags, so the link's handlers
			// apply to the image.
			hl.RenderBeginTag(writer);            

            Attributes["name"] = this.ClientID;
			base.Render(writer);
			hl.RenderEndTag(writer);
		}
		
		#endregion

		#region Private Methods

		private void SetJavascript(string over)
		{
			if (JavascriptIsSet)
				return;
            if (over.Length > 0)
            {
                //Create function to preload the specified image
                Page.ClientScript.RegisterStartupScript(GetType(),"newImagesdf",@"function HoverImage_newImage(arg) {
	                if (document.images) {
		                rslt = new Image();
		                rslt.src = arg;
		                return rslt;
	                } }", true);

                //Preload specified image - to make sure it's in cache before someone hovers over for the first time                
                Page.ClientScript.RegisterStartupScript(GetType(), "preload_" + ClientID, "  if (document.images) { HoverImage_newImage(\"" + over + "\"); }\r\n", true);
            }
			JavascriptIsSet = true;
		}
		#endregion
	}
}
