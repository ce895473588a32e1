/*
 * A div control that fills a Percentage of its width, using an image stretched over the filled
 * part when FillImageUrl is set, or a coloured inner div otherwise. Percentage is clamped on
 * assignment and kept in view state. The outer div hides overflow, so the fill cannot show past
 * its edges.
 */
using System;
using System.ComponentModel;
using System.Drawing;
using System.Web.UI;
using System.Web.UI.WebControls;

namespace EvbeDex.WebControls
{
    /// <summary>
    /// A horizontal bar filled to Percentage of its width, with FillImageUrl stretched over the
    /// filled part (or the ForeColor when there is no image) on the BackColor.
    /// </summary>
    [ToolboxData("<{0}:ProgressBar runat=server />")]
    public class ProgressBar : WebControl
    {
        public ProgressBar() : base(HtmlTextWriterTag.Div)
        {
        }

        [Category("Appearance"), DefaultValue(0)]
        public int Percentage
        {
            get { return ViewState["Percentage"] == null ? 0 : (int)ViewState["Percentage"]; }
            // Clamped when assigned, so 150 is stored as 100 and -3 as 0.
            set { ViewState["Percentage"] = Math.Max(0, Math.Min(100, value)); }
        }

        [Category("Appearance"), DefaultValue("")]
        public string FillImageUrl
        {
            get { return (string)ViewState["FillImageUrl"] ?? string.Empty; }
            set { ViewState["FillImageUrl"] = value; }
        }

        protected override void AddAttributesToRender(HtmlTextWriter writer)
        {
            // A border colour given alone gets a solid 1px border. A style or width that is set
            // explicitly is left for base to write.
            if (BorderColor != Color.Empty && BorderStyle == BorderStyle.NotSet)
                writer.AddStyleAttribute(HtmlTextWriterStyle.BorderStyle, "solid");
            if (BorderColor != Color.Empty && BorderWidth.IsEmpty)
                writer.AddStyleAttribute(HtmlTextWriterStyle.BorderWidth, "1px");
            writer.AddStyleAttribute(HtmlTextWriterStyle.Overflow, "hidden");
            base.AddAttributesToRender(writer);
        }

        protected override void RenderContents(HtmlTextWriter writer)
        {
            // For example, 40 gives "40%", which is used as the fill width and, for an image, as
            // its alt text.
            string width = Percentage + "%";
            if (FillImageUrl.Length > 0)
            {
                writer.AddAttribute(HtmlTextWriterAttribute.Src, ResolveUrl(FillImageUrl));
                writer.AddAttribute(HtmlTextWriterAttribute.Alt, width);
                writer.AddStyleAttribute(HtmlTextWriterStyle.Display, "block");
                writer.AddStyleAttribute(HtmlTextWriterStyle.Width, width);
                writer.AddStyleAttribute(HtmlTextWriterStyle.Height, "100%");
                // When ForeColor is set, it is painted as the image's background colour.
                if (ForeColor != Color.Empty)
                    writer.AddStyleAttribute(HtmlTextWriterStyle.BackgroundColor, ColorTranslator.ToHtml(ForeColor));
                writer.RenderBeginTag(HtmlTextWriterTag.Img);
            }
            else
            {
                writer.AddStyleAttribute(HtmlTextWriterStyle.Width, width);
                writer.AddStyleAttribute(HtmlTextWriterStyle.Height, "100%");
                // Without a ForeColor the fill uses a fixed default colour.
                writer.AddStyleAttribute(HtmlTextWriterStyle.BackgroundColor, ForeColor != Color.Empty ? ColorTranslator.ToHtml(ForeColor) : "#4682b4");
                writer.RenderBeginTag(HtmlTextWriterTag.Div);
            }
            // Closes whichever element was begun, either the img or the inner div.
            writer.RenderEndTag();
        }
    }
}
