using System.Collections;
using System.ComponentModel;
using System.Web.UI;
using System.Web.UI.WebControls;

namespace EvbeDex.Web.Controls
{
    /// <summary>
    /// A tile with a header and a list of label and value rows, followed by any child controls.
    /// The rows are kept in view state, so they survive postbacks.
    /// </summary>
    [ParseChildren(false), PersistChildren(true)]
    [ToolboxData("<{0}:TiledItem runat=server></{0}:TiledItem>")]
    public class TiledItem : WebControl
    {
        public TiledItem() : base(HtmlTextWriterTag.Div)
        {
        }

        [Category("Appearance"), DefaultValue("")]
        public string HeaderText
        {
            get { return (string)ViewState["HeaderText"] ?? string.Empty; }
            set { ViewState["HeaderText"] = value; }
        }

        private ArrayList SubHeaders
        {
            get
            {
                if (ViewState["SubHeaders"] == null)
                    ViewState["SubHeaders"] = new ArrayList();
                return (ArrayList)ViewState["SubHeaders"];
            }
        }

        /// <summary>
        /// Adds a row, or sets the value of the row of that label; the label is encoded, the value is written as HTML.
        /// </summary>
        public void AddSubHeader(string label, string valueHtml)
        {
            // A label given again (a page that sets its values anew on a postback) takes the new value.
            foreach (Pair row in SubHeaders)
                if ((string)row.First == label)
                {
                    row.Second = valueHtml;
                    return;
                }
            SubHeaders.Add(new Pair(label, valueHtml));
        }

        protected override void AddAttributesToRender(HtmlTextWriter writer)
        {
            if (CssClass.Length == 0)
                writer.AddAttribute(HtmlTextWriterAttribute.Class, "TiledItem");
            base.AddAttributesToRender(writer);
        }

        protected override void RenderContents(HtmlTextWriter writer)
        {
            writer.AddAttribute(HtmlTextWriterAttribute.Class, "TiledItemHeader");
            writer.RenderBeginTag(HtmlTextWriterTag.Div);
            writer.WriteEncodedText(HeaderText);
            writer.RenderEndTag();
            if (SubHeaders.Count > 0)
            {
                writer.AddAttribute(HtmlTextWriterAttribute.Class, "TiledItemRows");
                writer.RenderBeginTag(HtmlTextWriterTag.Table);
                foreach (Pair row in SubHeaders)
                {
                    writer.RenderBeginTag(HtmlTextWriterTag.Tr);
                    writer.RenderBeginTag(HtmlTextWriterTag.Th);
                    writer.WriteEncodedText((string)row.First ?? string.Empty);
                    writer.RenderEndTag();
                    writer.RenderBeginTag(HtmlTextWriterTag.Td);
                    writer.Write((string)row.Second);
                    writer.RenderEndTag();
                    writer.RenderEndTag();
                }
                writer.RenderEndTag();
            }
            base.RenderContents(writer);
        }
    }
}
