using System;
using System.ComponentModel;
using System.Web;
using System.Web.UI;
using System.Web.UI.WebControls;

using EvbeDex.Common;

namespace EvbeDex.Web.Controls
{
    /// <summary>
    /// One icon of a page's button bar: an anchor with the skin image and the globalized text.
    /// With no NavigateURL and no client script, clicking posts back and raises Click.
    /// </summary>
    [ToolboxData("<{0}:ButtonBarIcon runat=server></{0}:ButtonBarIcon>")]
    [DefaultProperty("ResourceIDGlobal"), DefaultEvent("Click")]
    public class ButtonBarIcon : WebControl, IPostBackEventHandler
    {
        public event EventHandler Click;

        [Category("Appearance"), DefaultValue("")]
        public string ResourceIDGlobal
        {
            get { return (string)ViewState["ResourceIDGlobal"] ?? string.Empty; }
            set { ViewState["ResourceIDGlobal"] = value; }
        }

        [Category("Appearance"), DefaultValue("")]
        public string Text
        {
            get { return (string)ViewState["Text"] ?? string.Empty; }
            set { ViewState["Text"] = value; }
        }

        /// <summary>
        /// Image file under the skin's Images folder, e.g. "ButtonBar/Add.png".
        /// </summary>
        [Category("Appearance"), DefaultValue("")]
        public string ImageFile
        {
            get { return (string)ViewState["ImageFile"] ?? string.Empty; }
            set { ViewState["ImageFile"] = value; }
        }

        [Category("Behavior"), DefaultValue("")]
        public string NavigateURL
        {
            get { return (string)ViewState["NavigateURL"] ?? string.Empty; }
            set { ViewState["NavigateURL"] = value; }
        }

        [Category("Behavior"), DefaultValue("")]
        public string ClientSideScriptOnClick
        {
            get { return (string)ViewState["ClientSideScriptOnClick"] ?? string.Empty; }
            set { ViewState["ClientSideScriptOnClick"] = value; }
        }

        /// <summary>
        /// The text shown: the global resource when ResourceIDGlobal is set, else Text, else (as
        /// GlobalizedLabel does) the ID.
        /// </summary>
        public string DisplayText
        {
            get { return ResourceIDGlobal.Length > 0 ? ResourceManager.GetGlobalResourceString(ResourceIDGlobal) : Text.Length > 0 ? Text : ID ?? string.Empty; }
        }

        /// <summary>
        /// The script a click runs: the client script when set, else the postback (after any
        /// confirmation a derived icon asks for). Empty when the icon only navigates.
        /// </summary>
        public virtual string GetClickScript()
        {
            if (ClientSideScriptOnClick.Length > 0)
                return ClientSideScriptOnClick;
            if (NavigateURL.Length > 0)
                return string.Empty;
            return Page.ClientScript.GetPostBackEventReference(this, string.Empty) + ";";
        }

        /// <summary>
        /// A JavaScript function expression doing what a click does, for client callbacks such as
        /// a grid's delete key.
        /// </summary>
        public string GetJavascriptCommand()
        {
            string script = GetClickScript();
            if (script.Length == 0 && NavigateURL.Length > 0)
                script = "location.href='" + HttpUtility.JavaScriptStringEncode(ResolveUrl(NavigateURL)) + "';";
            return "function(){" + script + "}";
        }

        protected virtual string ImageUrl
        {
            get { return WebPath.VirtualSkinPath + Page.Theme + "/Images/" + ImageFile; }
        }

        /// <summary>
        /// Whether the text is written beside the image; it is always the tooltip.
        /// </summary>
        protected virtual bool ShowText
        {
            get { return true; }
        }

        protected override void Render(HtmlTextWriter output)
        {
            string text = DisplayText;
            output.AddAttribute(HtmlTextWriterAttribute.Id, ClientID);
            output.AddAttribute(HtmlTextWriterAttribute.Class, CssClass.Length > 0 ? CssClass : "ButtonBarIcon");
            output.AddAttribute(HtmlTextWriterAttribute.Href, NavigateURL.Length > 0 ? ResolveUrl(NavigateURL) : "javascript:void(0);");
            string script = GetClickScript();
            if (script.Length > 0)
                output.AddAttribute(HtmlTextWriterAttribute.Onclick, script);
            output.AddAttribute(HtmlTextWriterAttribute.Title, text);
            output.RenderBeginTag(HtmlTextWriterTag.A);
            if (ImageFile.Length > 0)
            {
                output.AddAttribute(HtmlTextWriterAttribute.Src, ImageUrl);
                output.AddAttribute(HtmlTextWriterAttribute.Alt, text);
                output.RenderBeginTag(HtmlTextWriterTag.Img);
                output.RenderEndTag();
            }
            if (ShowText)
            {
                output.RenderBeginTag(HtmlTextWriterTag.Span);
                output.WriteEncodedText(text);
                output.RenderEndTag();
            }
            output.RenderEndTag();
        }

        public void RaisePostBackEvent(string eventArgument)
        {
            OnClick(EventArgs.Empty);
        }

        protected virtual void OnClick(EventArgs e)
        {
            if (Click != null)
                Click(this, e);
        }
    }
}
