/// <summary>
/// Simple labeled page identifier used for redirection and javascript identification purposes
/// </summary>

using System.ComponentModel;
using System.Web.UI;

namespace SSWeb.UserControls
{

    /// <summary>
    /// Simple labeled page identifier used for redirection and javascript identification purposes
    /// </summary>
    [ToolboxData("<{0}:PageIdentifier runat=\"server\" />")]
    public class PageIdentifier : LiteralControl
    {
        /// <summary>
        /// Each new instance gets a fresh 32-digit hex GUID with no hyphens. On postback, control
        /// state then replaces it with the value saved earlier, so the identifier stays the same
        /// across requests for the page.
        /// </summary>
        public PageIdentifier()
        {
            IdentifierValue = System.Guid.NewGuid().ToString("n");
        }

        [
      Bindable(true),
      Category("Behavior"),
      DefaultValue(""),
      Description("The ID in control state.")
      ]
        public string IdentifierValue { get; set; }

        protected override void OnInit(System.EventArgs e)
        {
            base.OnInit(e);

            // Registering is what makes the page call SaveControlState and LoadControlState for
            // this control. Without it the identifier would be regenerated on every request.
            Page.RegisterRequiresControlState(this);
        }

        protected override object SaveControlState()
        {
            object parentState = base.SaveControlState();

            if (parentState != null)
            {
                // The state has two shapes: a Pair when the base class has state of its own,
                // otherwise the bare identifier string. LoadControlState tells them apart by type.
                return new Pair(parentState, IdentifierValue);
            }

            return IdentifierValue;
        }

        protected override void LoadControlState(object state)
        {
            if (state == null) return;
            // A Pair hands its first part back to the base class and its second part to the
            // identifier. A bare string is the identifier alone, and anything else goes to the
            // base class.
            var pair = state as Pair;
            if (pair != null)
            {
                base.LoadControlState(pair.First);
                IdentifierValue = (string)pair.Second;
            }
            else if (state is string)
            {
                IdentifierValue = (string)state;
            }
            else
            {
                base.LoadControlState(state);
            }
        }
    }
}
