using System;
using System.Collections.Generic;
using System.Web.UI;

namespace EvbeDex.HyperControls
{
    /// <summary>
    /// A setting row whose setting cell holds the controls written inside it in the markup.
    /// </summary>
    [ParseChildren(false), PersistChildren(true)]
    [ToolboxData("<{0}:ExtensibleSetting runat=\"server\"></{0}:ExtensibleSetting>")]
    public class ExtensibleSetting : BaseSetting
    {
        private List<Control> _content = new List<Control>();

        /// <summary>
        /// Markup children arrive before OnInit builds the cells, so they are kept until then.
        /// </summary>
        protected override void AddParsedSubObject(object obj)
        {
            Control c = obj as Control;
            if (c != null)
                _content.Add(c);
        }

        protected override void CreateControls()
        {
            base.CreateControls();
            foreach (Control c in _content)
                colSetting.Controls.Add(c);
        }

        protected override void RegisterClientModules(ValidationSettings settings)
        {}
    }
}
