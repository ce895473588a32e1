/*
 * Writes the form tag's attributes. When the current request's Items hold an HTTP_X_REWRITE_URL
 * entry, it writes a fixed attribute set that leaves out the action attribute; otherwise it uses
 * the normal HtmlForm rendering.
 */
using System.Web;
using System.Web.Security;
using System.Web.UI;
using System.Web.UI.HtmlControls;
using System.Web.UI.WebControls;
using System.Web.UI.WebControls.WebParts;
using EvbeDex.Web.Controls;

namespace EvbeDex.Web.Controls {
    /// <summary>
    /// ActionlessForm
    /// </summary>
    public class ActionlessForm : HtmlForm
    {
        #region Methods
        /// <summary>
        /// RenderAttributes
        /// </summary>
        /// <param name="writer"></param>
        protected override void RenderAttributes(HtmlTextWriter writer)
        {
            object o = HttpContext.Current.Items["HTTP_X_REWRITE_URL"];
            if (o == null)
            {
                base.RenderAttributes(writer);
            }
            else
            {
                // Only these five attributes, plus any already in Attributes, are written, so the
                // form gets no action attribute in this branch.
                Attributes.Add("enctype", this.Enctype);
                Attributes.Add("id", this.ClientID);
                Attributes.Add("method", this.Method);
                Attributes.Add("name", this.Name);
                Attributes.Add("target", this.Target);
                Attributes.Render(writer);
            }
        }
        #endregion
    }
}
