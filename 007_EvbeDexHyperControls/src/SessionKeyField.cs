using System;
using System.Web.UI;
using System.Web.UI.WebControls;
using EvbeDex.HyperControls;


namespace EvbeDex.HyperControls
{
    /// <summary>
    /// A hidden form field which generates a unique key for use in a user session.
    /// </summary>
    public class SessionKeyField : HiddenField
    {
        protected override void OnInit(EventArgs e)
        {
            // A new key is made on every request before the base init; any posted value is then
            // loaded from the form over it, so the key persists across postbacks.
            Value = Guid.NewGuid().ToString("n");
            base.OnInit(e);
        }
    }
}
