/*
 * A hyperlink that turns on the inherited auto flag when it is built and again at render time, so
 * GlobalizedHyperLink builds its text key from the control ID.
 */
using System.Data.SqlClient;
using System.ComponentModel;
using System.ComponentModel.Design;
using System.Web; 
using System.Web.SessionState;
using System.Web.UI; 
using System.Web.UI.WebControls;
using System.Web.UI.HtmlControls;

using EvbeDex.Web.Controls; 

namespace EvbeDex.Web.Controls { 
	/// <summary>
	/// Represents an automatic globalized HTML hyperlink element. 
	/// </summary>
	[ToolboxData("<{0}:AutoHyperLink runat=server />"), DefaultProperty("ID"), Designer(typeof(GlobalizedLabelDesigner))]
	public class AutoHyperLink : GlobalizedHyperLink {
		public AutoHyperLink()
		{
			auto = true; 
		}

		protected override void Render(HtmlTextWriter output)
		{
			// Setting the flag again here overrides any Auto=false made after construction, unless
			// a resource ID is set, which the base render checks first.
			auto = true; 
			base.Render (output);
		}
	}	//	end class
}
