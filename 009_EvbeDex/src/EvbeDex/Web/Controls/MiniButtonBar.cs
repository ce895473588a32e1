using System.Collections.Generic;
using System.Web.UI;
using System.Web.UI.WebControls;

namespace EvbeDex.Web.Controls
{
    /// <summary>
    /// A small row of image buttons that run client script. Buttons are added in code on each
    /// request; the disabled image is given as data-disabled-src for the client to switch to.
    /// </summary>
    [ToolboxData("<{0}:MiniButtonBar runat=server />")]
    public class MiniButtonBar : WebControl
    {
        private class MiniButton
        {
            public string ID, Image, DisabledImage, Text, Script;
        }

        private readonly List<MiniButton> _buttons = new List<MiniButton>();

        public MiniButtonBar() : base(HtmlTextWriterTag.Div)
        {
        }

        /// <summary>
        /// Adds a button; the images are files under the skin's Images/MiniButtonBar folder.
        /// </summary>
        public void AddButton(string id, string image, string disabledImage, string text, string clientScript)
        {
            _buttons.Add(new MiniButton { ID = id, Image = image, DisabledImage = disabledImage, Text = text, Script = clientScript });
        }

        protected override void AddAttributesToRender(HtmlTextWriter writer)
        {
            if (CssClass.Length == 0)
                writer.AddAttribute(HtmlTextWriterAttribute.Class, "MiniButtonBar");
            base.AddAttributesToRender(writer);
        }

        protected override void RenderContents(HtmlTextWriter writer)
        {
            string images = WebPath.VirtualSkinPath + Page.Theme + "/Images/MiniButtonBar/";
            foreach (MiniButton button in _buttons)
            {
                writer.AddAttribute(HtmlTextWriterAttribute.Id, ClientID + "_" + button.ID);
                writer.AddAttribute(HtmlTextWriterAttribute.Href, "javascript:void(0);");
                writer.AddAttribute(HtmlTextWriterAttribute.Onclick, button.Script);
                writer.AddAttribute(HtmlTextWriterAttribute.Title, button.Text);
                writer.RenderBeginTag(HtmlTextWriterTag.A);
                writer.AddAttribute(HtmlTextWriterAttribute.Src, images + button.Image);
                writer.AddAttribute("data-disabled-src", images + button.DisabledImage);
                writer.AddAttribute(HtmlTextWriterAttribute.Alt, button.Text);
                writer.RenderBeginTag(HtmlTextWriterTag.Img);
                writer.RenderEndTag();
                writer.RenderEndTag();
            }
        }
    }
}
