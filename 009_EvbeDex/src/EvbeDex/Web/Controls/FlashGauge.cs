/*
 * Renders an object element with an embed fallback inside it, showing a Flash movie from the
 * current theme's Flash folder. TagKey and AddAttributesToRender shape the object tag.
 * RenderContents writes the param children and the embed, and RenderEndTag appends a script after
 * the closing tag that defines a FlashProxy and a sendData_<ID> function. The object params and
 * the embed use the same movie path and FlashVars lcId=<ID>, so the movie and the page script both
 * carry the control ID.
 */
using System;
using System.ComponentModel;
using System.Web;
using System.Web.UI;
using System.Web.UI.WebControls;

namespace EvbeDex.Web.Controls
{
    /// <summary>
    /// Generates a flash file movie.
    /// </summary>
    [ToolboxData("<{0}:Flash runat=server></{0}:Flash>")]
    [DefaultProperty("Text")]
    public class FlashGauge : WebControl
    {
        private string _swfFile;

        /// <summary>
        /// Property Macromedia Flash swf file
        /// </summary>
        [Category("Appearance"),
        Bindable(true),
        DefaultValue("")]
        public string SwfFile
        {
            // A null value reads back as empty, so the movie path then ends at the Flash folder.
            get { if (_swfFile != null) { return _swfFile; } else { return string.Empty; } }
            set { _swfFile = value; }
        }

        /// <summary>
        /// Makes the outer element an object tag instead of the WebControl default span.
        /// </summary>
        protected override System.Web.UI.HtmlTextWriterTag TagKey
        {
            get
            {
                return HtmlTextWriterTag.Object;
            }
        }

        /// <summary>
        /// Event triggered when the HTML text is added to the render stream.
        /// </summary>
        /// <param name="writer"></param>
        protected override void AddAttributesToRender(HtmlTextWriter writer)
        {
            // The base call adds the standard WebControl attributes first; the object-specific
            // ones follow.
            base.AddAttributesToRender(writer);
            writer.AddAttribute("classid", "clsid:d27cdb6e-ae6d-11cf-96b8-444553540000");
            // The codebase scheme follows the request, so a secure page refers to the cab over
            // HTTPS.
            if (this.Page.Request.IsSecureConnection == true)
            {
                writer.AddAttribute("codebase", "https://fpdownload.macromedia.com/pub/shockwave/cabs/flash/swflash.cab#version=8,0,0,0");
            }
            else
            {
                writer.AddAttribute("codebase", "http://fpdownload.macromedia.com/pub/shockwave/cabs/flash/swflash.cab#version=8,0,0,0");
            }
            writer.AddAttribute("id", this.ID);
            writer.AddAttribute("align", "middle");
        }

        /// <summary>
        /// Event triggered after the HTML text is added to the render stream.
        /// </summary>
        /// <param name="output"></param>
        protected override void RenderContents(HtmlTextWriter output)
        {
            // Raising the indent nests the param lines under the object tag; it is lowered again
            // after the embed.
            output.Indent += 1;

            output.WriteBeginTag("param");
            output.WriteAttribute("name", "allowScriptAccess");
            output.WriteAttribute("value", "sameDomain");
            // WriteBeginTag leaves the tag open, so ' />' closes each param as a self-closing
            // element.
            output.Write(" />");
            output.WriteLine();
            output.WriteBeginTag("param");
            output.WriteAttribute("name", "movie");
            // For example, VirtualSkinPath '/app/App_Themes/', theme 'Blue' and SwfFile
            // 'gauge.swf' give '/app/App_Themes/Blue/Flash/gauge.swf'.
            output.WriteAttribute("value", WebPath.VirtualSkinPath + Page.Theme + "/Flash/" + SwfFile);
            output.Write(" />");
            output.WriteLine();
            output.WriteBeginTag("param");
            output.WriteAttribute("name", "quality");
            output.WriteAttribute("value", "high");
            output.Write(" />");
            output.WriteLine();
            output.WriteBeginTag("param");
            output.WriteAttribute("name", "bgcolor");
            output.WriteAttribute("value", "#ffffff");
            output.Write(" />");
            output.WriteLine();
            output.WriteBeginTag("param");
            output.WriteAttribute("name", "wmode");
            output.WriteAttribute("value", "opaque");
            output.Write(" />");
            output.WriteLine();
            output.WriteBeginTag("param");
            output.WriteAttribute("name", "FlashVars");
            output.WriteAttribute("value", "lcId=" + this.ID);
            output.Write(" />");
            output.WriteLine();

            // AddAttribute queues attributes for the next RenderBeginTag, so all of these land on
            // the embed tag.
            output.AddAttribute("src", WebPath.VirtualSkinPath + Page.Theme + "/Flash/" + SwfFile);
            output.AddAttribute("quality", "high");
            output.AddAttribute("wmode", "opaque");
            output.AddAttribute("bgcolor", "#ffffff");
            // Unit.ToString keeps the unit, so a width of 200 pixels is written as '200px'.
            output.AddAttribute("width", this.Width.ToString());
            output.AddAttribute("height", this.Height.ToString());
            output.AddAttribute("name", this.ID);
            output.AddAttribute("FlashVars", "lcId=" + this.ID);
            output.AddAttribute("align", "middle");
            output.AddAttribute("allowScriptAccess", "sameDomain");
            output.AddAttribute("type", "application/x-shockwave-flash");
            if (this.Page.Request.IsSecureConnection == true)
            {
                output.AddAttribute("pluginspage", "https://www.macromedia.com/go/getflashplayer");
            }
            else
            {
                output.AddAttribute("pluginspage", "http://www.macromedia.com/go/getflashplayer");
            }
            output.RenderBeginTag(HtmlTextWriterTag.Embed);
            output.RenderEndTag();
            output.Indent -= 1;
        }

        public override void RenderEndTag(HtmlTextWriter writer)
        {
            base.RenderEndTag(writer);
            // Braces are doubled because the text is a format string; an ID of g1 yields
            // flashProxy_g1 and sendData_g1, which the manager's tick scripts call.
            writer.Write("<script type=\"text/javascript\">var flashProxy_{0} = new FlashProxy(\"{0}\", \"JavaScriptFlashGateway.swf\"); function sendData_{0}(str){{ flashProxy_{0}.call(\"SetDataPoint\", str); }}</script>", this.ID);
        }
    }
}
