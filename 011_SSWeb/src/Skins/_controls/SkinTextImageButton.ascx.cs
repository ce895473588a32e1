/*
 * Renders a hyperlink with an optional skin image and a caption, and turns clicks on it into a
 * server-side Click event. Every setting is stored in ViewState, so settings survive postbacks.
 * Render resolves the caption from a global resource, a page-scoped resource or plain Text. It
 * then picks the link behaviour: a URL, a client script, or a postback reference to this control.
 * When the postback reference is used, ASP.NET routes the return trip to RaisePostBackEvent, which
 * fires Click.
 */
namespace SSWeb.Skins._controls
{
	using System;
	using System.ComponentModel;
	using System.Drawing.Text;
	using System.Web;
	using System.Web.UI;
	using System.Web.UI.HtmlControls;
	using System.Web.UI.WebControls;
	using ComponentArt.Web.UI;

	[ToolboxData("<{0}:SkinTextImageButton runat=server></{0}:SkinTextImageButton>")]
	[DefaultProperty("Text"), DefaultEvent("Click")]
	public class SkinTextImageButton : System.Web.UI.WebControls.WebControl, IPostBackEventHandler
	{
		/// <summary>
		/// Prefix stripped from the page class name before page-scoped resource keys are built; as
		/// a static field it is shared by every instance.
		/// </summary>
		public static string BaseNamespace = "SMWeb.";

		[Category("Appearance"), Bindable(true), DefaultValue("")]
		public string Text
		{
			get{return (string)ViewState["Text"];}
			set{ViewState["Text"] = value;}
		}

		[Category("Appearance"), Bindable(true), DefaultValue("")]
		public string ResourceIDPage
		{
			get{return (string)ViewState["ResourceIDPage"];}
			set{ViewState["ResourceIDPage"] = value;}
		}

		[Category("Appearance"), Bindable(true), DefaultValue("True")]
		public bool ShowText
		{
			get{ 
				// ViewState returns null for a key that was never set, so an unset ShowText counts
				// as true.
				if(ViewState["ShowText"]==null) return true; else return (bool)ViewState["ShowText"];
			}
			set{ViewState["ShowText"] = value;}
		}
		
		[Category("Appearance"), Bindable(true), DefaultValue("")]
		public string ResourceIDGlobal
		{
			get{return (string)ViewState["ResourceIDGlobal"];}
			set{ViewState["ResourceIDGlobal"] = value;}
		}

		[Category("Appearance"), Bindable(true), DefaultValue("")]
		public string ImageFile
		{
			get{return (string)ViewState["ImageFile"];}
			set{ViewState["ImageFile"] = value;}
		}

		[Category("Behavior"), Bindable(true), DefaultValue("")]
		public string NavigateTarget
		{
			get{return (string)ViewState["NavigateTarget"];}
			set{ViewState["NavigateTarget"] = value;}
		}

		[Category("Behavior"), Bindable(true), DefaultValue("")]
		public string NavigateURL
		{
			get{return (string)ViewState["NavigateURL"];}
			set{ViewState["NavigateURL"] = value;}
		}

		[Category("Behavior"), Bindable(true), DefaultValue("")]
		public string ClientSideScriptOnClick
		{
			get{return (string)ViewState["ClientSideScriptOnClick"];}
			set{ViewState["ClientSideScriptOnClick"] = value;}
		}
		protected override void Render(System.Web.UI.HtmlTextWriter output)
		{
			string sText = "";
			// Caption source order is a global resource ID first, then a page resource ID, then
			// Text.
			if(ResourceIDGlobal != null && ResourceIDGlobal.Length > 0)
				sText = EvbeDex.Common.ResourceManager.GetGlobalResourceString(ResourceIDGlobal);
			else if(ResourceIDPage != null && ResourceIDPage.Length > 0)
			{
				string baseNamespace = SkinTextImageButton.BaseNamespace;

				// BaseType is taken because the runtime page class derives from the code-behind
				// class; for example, SMWeb.Admin.Users with ResourceIDPage Save yields the key
				// Admin.Users_Save.
				string pageClass = Page.GetType().BaseType.ToString();
				if(pageClass.StartsWith(baseNamespace))
					pageClass = pageClass.Substring(baseNamespace.Length);

				sText = EvbeDex.Common.ResourceManager.GetGlobalResourceString(pageClass + "_" + ResourceIDPage,pageClass+"_");
			}
			else
				sText = Text;

			// Only one click behaviour is emitted: a navigation URL, else a client script with a
			// dummy href, else a postback that ends in RaisePostBackEvent.
			if(NavigateURL != null && NavigateURL.Length > 0)
			{
				output.AddAttribute("href",NavigateURL);
				if(NavigateTarget != null && NavigateTarget.Length > 0)
					output.AddAttribute("target",NavigateTarget);
			}
			else if(ClientSideScriptOnClick != null && ClientSideScriptOnClick.Length > 0)
			{
				output.AddAttribute("href","#");
				output.AddAttribute("onclick",ClientSideScriptOnClick);
			}
			else
				output.AddAttribute("href","javascript:" + Page.GetPostBackEventReference(this)); 

			// AddAttribute values are consumed by the next RenderBeginTag, so every anchor
			// attribute must be added before the anchor tag is opened.
			output.AddAttribute("id",ID + "_hyperlink");
			if(CssClass != null && CssClass.Length > 0)
				output.AddAttribute("class",CssClass); 
			
			if(Attributes["onClick"]!=null && Attributes["onClick"]!="")
				output.AddAttribute("onClick",Attributes["onClick"]);
			output.RenderBeginTag("a");

			if(ImageFile != null && ImageFile.Length > 0)
			{
				// In the designer, a fixed default skin image folder is used instead of the
				// selected skin's path.
				if(Site != null && Site.DesignMode)
					output.AddAttribute("src","/SSWeb3/Skins/_default/Images/" + ImageFile);
				else
					output.AddAttribute("src",Global.SelectedSkinVPath + "Images/" + ImageFile);
				output.AddAttribute("align","absmiddle");
				output.AddAttribute("border","0");
				output.RenderBeginTag("img");
				output.RenderEndTag();
			}

			// When text is wanted but the caption resolves empty, the control ID is written in
			// brackets so the missing caption stays visible on the page.
			if(ShowText)
				if(sText != null && sText.Length > 0)
					output.Write(" " + sText);
				else
					output.Write(" [{0}]",ID);
			
			output.RenderEndTag();
		}

		#region handle button click event
		public event EventHandler Click;

		/// <summary>
		/// ASP.NET calls this on a postback to this control; the event argument is ignored.
		/// </summary>
		public void RaisePostBackEvent(string eventArgument)
		{
			if(Click != null)
				Click(this, EventArgs.Empty);
		}

		/// <summary>
		/// Raises Click directly; RaisePostBackEvent does not go through this method, so overriding
		/// it does not change postback handling.
		/// </summary>
		protected virtual void OnClick(EventArgs e)
		{
			if( Click != null )
				Click( this, EventArgs.Empty );
		}
		#endregion

	}
}
