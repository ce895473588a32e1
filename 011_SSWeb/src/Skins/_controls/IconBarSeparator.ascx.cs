namespace SSWeb.Skins._controls
{
	using System.Web.UI;

	/// <summary>
	/// Divider between the icon buttons of a button bar
	/// </summary>
	public class IconBarSeparator : System.Web.UI.WebControls.WebControl
	{
		protected override void Render(HtmlTextWriter writer)
		{
			writer.Write("<span class=\"IconBarSeparator\"></span>");
		}
	}
}
