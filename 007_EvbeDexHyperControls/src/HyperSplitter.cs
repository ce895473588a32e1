using System;
using System.ComponentModel;
using System.Web.UI;
using System.Web.UI.WebControls;
using EvbeDex.Common;

namespace EvbeDex.HyperControls
{
    /// <summary>
    /// Lays its panes side by side (Vertical, the default) or one above the other (Horizontal).
    /// A HyperSplitBar between two panes lets the user drag the size of the pane before it.
    /// </summary>
    [ParseChildren(false), PersistChildren(true)]
    [ToolboxData("<{0}:HyperSplitter runat=\"server\"></{0}:HyperSplitter>")]
    public class HyperSplitter : WebControl
    {
        [Bindable(true), DefaultValue(Orientation.Vertical), Category("Layout")]
        public Orientation Orientation
        {
            get { return (Orientation)(ViewState["Orientation"] ?? Orientation.Vertical); }
            set { ViewState["Orientation"] = value; }
        }

        protected override HtmlTextWriterTag TagKey
        {
            get { return HtmlTextWriterTag.Div; }
        }

        protected override void OnPreRender(EventArgs e)
        {
            base.OnPreRender(e);
            ClientScriptProxy.Current.RegisterClientScriptResource(this, typeof(HyperGrid), "EvbeDex.HyperControls.HyperSplitter.js");
        }

        protected override void AddAttributesToRender(HtmlTextWriter writer)
        {
            if (ID == null)
                writer.AddAttribute(HtmlTextWriterAttribute.Id, ClientID);
            if (CssClass.Length == 0)
                writer.AddAttribute(HtmlTextWriterAttribute.Class, Orientation == Orientation.Vertical ? "HyperSplitter vertical" : "HyperSplitter horizontal");
            writer.AddStyleAttribute(HtmlTextWriterStyle.Display, "flex");
            writer.AddStyleAttribute("flex-direction", Orientation == Orientation.Vertical ? "row" : "column");
            base.AddAttributesToRender(writer);
        }
    }

    /// <summary>
    /// A pane of a HyperSplitter holding the controls written inside it. A pane without a Width
    /// (or, laid one above the other, a Height) takes the room left over.
    /// </summary>
    [ParseChildren(false), PersistChildren(true)]
    [ToolboxData("<{0}:HyperPane runat=\"server\"></{0}:HyperPane>")]
    public class HyperPane : WebControl
    {
        protected override HtmlTextWriterTag TagKey
        {
            get { return HtmlTextWriterTag.Div; }
        }

        protected override void AddAttributesToRender(HtmlTextWriter writer)
        {
            if (ID == null)
                writer.AddAttribute(HtmlTextWriterAttribute.Id, ClientID);
            if (CssClass.Length == 0)
                writer.AddAttribute(HtmlTextWriterAttribute.Class, "HyperPane");
            writer.AddStyleAttribute(HtmlTextWriterStyle.Overflow, "auto");
            if (Width.IsEmpty && Height.IsEmpty)
                writer.AddStyleAttribute("flex", "1 1 auto");
            base.AddAttributesToRender(writer);
        }
    }

    /// <summary>
    /// The bar between two panes; dragging it resizes the pane before it.
    /// </summary>
    [ToolboxData("<{0}:HyperSplitBar runat=\"server\" />")]
    public class HyperSplitBar : WebControl
    {
        protected override HtmlTextWriterTag TagKey
        {
            get { return HtmlTextWriterTag.Div; }
        }

        protected override void AddAttributesToRender(HtmlTextWriter writer)
        {
            if (ID == null)
                writer.AddAttribute(HtmlTextWriterAttribute.Id, ClientID);
            if (CssClass.Length == 0)
                writer.AddAttribute(HtmlTextWriterAttribute.Class, "HyperSplitBar");
            writer.AddAttribute("onmousedown", "return HyperSplitStart(this, event);");
            writer.AddStyleAttribute("flex", "0 0 auto");
            base.AddAttributesToRender(writer);
        }
    }
}
