using System.ComponentModel;
using System.Web.UI; 

namespace EvbeDex.Web.Controls {
	/// <summary>
	/// Represents an automatic globalized check box: the resource key comes from the page and
	/// the control ID.
	/// </summary>
	[ToolboxData("<{0}:AutoCheckbox runat=server />"), DefaultProperty("ID"), Designer(typeof(GlobalizedLabelDesigner))]
	public class AutoCheckbox : GlobalizedCheckbox 
	{
		public AutoCheckbox()
		{
			auto = true;
		}

		protected override void Render(HtmlTextWriter output)
		{
			auto = true;
			base.Render (output);
		}
	}
}
