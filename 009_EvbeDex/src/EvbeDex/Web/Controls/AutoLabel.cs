/*
 * A label that turns on the inherited auto flag in its constructor and again just before it hands
 * off to the GlobalizedLabel render.
 */
using System.Net.Mail;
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
	/// Represents an automatic globalized HTML label element.  
	/// </summary>
	[ToolboxData("<{0}:AutoLabel runat=server />"), DefaultProperty("ID"), Designer(typeof(GlobalizedLabelDesigner))]
	public class AutoLabel : GlobalizedLabel 
	{
		public AutoLabel()
		{
			auto = true;
		}

		protected override void Render(HtmlTextWriter output)
		{
			// Setting the flag again here overrides any assignment made to it between construction
			// and rendering.
			auto = true;
			base.Render (output);
		}

	}

}
