/*
 * Renders an item as one div holding an icon span classed by CssClass, an optional h3 heading, an
 * optional drop-down menu and an optional paragraph. A menu given to the constructor or the Menu
 * property is added as a child in OnLoad, and RenderControl later renders it into a string to
 * embed. CompareTo orders widgets newest first by SortDate.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Text;
using EvbeDex.Common;
using System.Web.UI.HtmlControls;
using System.Web.UI;
using System.IO;
using System.Web.UI.WebControls.WebParts;
using EvbeDex.Web.WebControls;

namespace SSWeb.UserControls.Common
{
	[
	ToolboxData("<{0}:Widget runat=server></{0}:Widget>"),
	ToolboxBitmap(typeof(System.Web.UI.WebControls.Image)),
	ParseChildren(true), // This is IMPORTANT
	PersistChildren(false) // Also IMPORTANT
	]
	public class Widget : Control, INamingContainer, IComparable<Widget>
	{
		public Widget()
		{
			Color = WidgetColorTypes.Gray;
		}
		public Widget(MenuBar Menu)
		{
			this.Menu = Menu;
			Color = WidgetColorTypes.Gray;
		}
		public string HeaderText1 { get; set; }
		public string HeaderText2 { get; set; }
		public List<SubHeader> SubHeaderRows { get; set; }
		public bool IsCollapsable { get; set; }
		public bool IsExpanded { get; set; }
		public string Content { get; set; }
		public string CssClass { get; set; }
		public MenuBar Menu { get; set; }
		public WidgetColorTypes Color { get; set; }
		public DateTime SortDate { get; set; }
		public string Group { get; set; }
		public bool IsHidden { get; set; }

		public int CompareTo(Widget other)
		{
			// Negating reverses date order: if this SortDate is later than the other's, the date
			// comparison gives 1, negated to -1, so a sort puts this widget first.
			return -1 * SortDate.CompareTo(other.SortDate);
		}
		protected override void OnLoad(EventArgs e)
		{
			if (Menu != null)
			{
				Menu.EnableViewState = true;
				Controls.Add(Menu);
			}
			base.OnLoad(e);
		}
		/// <summary>
		/// Overriding RenderControl instead of Render means the base class never renders child
		/// controls, the added menu included; the menu appears only through the string built below.
		/// </summary>
		public override void RenderControl(HtmlTextWriter writer)
		{
			string strHeader1 = "";
			if (!HeaderText1.IsNullOrEmpty())
			{
				strHeader1 = string.Format("<h3>{0}</h3>", HeaderText1);
			}
			string strMenu = "";
			if (Menu != null && Menu.Items.Count > 0)
			{
				Menu.CssClass = "dropmenu";
				StringBuilder sb = new StringBuilder();
				HtmlTextWriter sw = new HtmlTextWriter(
					new StringWriter(sb));
				Menu.RenderControl(sw);
				strMenu = sb.ToString();
			}
			string strContent = "";
			if (!Content.IsNullOrEmpty())
			{
				strContent = string.Format("<p>{0}</p>", Content);
			}
			writer.Write("<div class=\"site-issue\"><span class=\"icon {0}\"></span>{1}{2}{3}</div>", CssClass, strHeader1, strMenu, strContent);
		}

		public struct SubHeader
		{
			public string Header { get; set; }
			public string Content { get; set; }
		}
	}
}
