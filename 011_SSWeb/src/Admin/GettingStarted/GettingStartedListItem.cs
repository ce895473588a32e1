/*
 * Renders one getting-started task as a table row, with a checkbox cell and a cell holding a link
 * whose text is looked up from TaskResourceID. Index, Name, TaskResourceID and LinkHref are read
 * when the row initializes, so set them before OnInit runs. MarkCompleted needs the link to exist,
 * so call it only after initialization.
 */
using System;
using System.Web;
using System.Web.UI;
using System.Web.UI.WebControls;
using EvbeDex.Common;

namespace SSWeb.Admin.GettingStarted
{
	public class GettingStartedListItem : TableRow
	{
		private TableCell checkBoxCell;
		private TableCell labelCell;

		public CheckBox CheckBox;
		private HyperLink taskLabel;

		public string TaskResourceID { get; set; }
		public int Index { get; set; }
		public string Name { get; set; }
		public bool Completed { get; set; }
		public string LinkHref { get; set; }


		

		public void MarkCompleted()
		{
			Completed = true;
			// Appends a class instead of replacing it, so ListItemLabel stays; a second call adds
			// StrikenItem again.
			taskLabel.CssClass += " StrikenItem";
		}

		#region Overrides
		/// <summary>
		/// Loads child controls.
		/// </summary>
		protected override void OnInit(EventArgs e)
		{
			//must always call the oninit of the base class
			base.OnInit(e);
			CreateControls();
		}


		protected virtual void CreateControls()
		{
			base.CreateChildControls();
			checkBoxCell = new TableCell();
			labelCell = new TableCell();

			// Even indexes get ListItem and odd ones get ListItemAlt, so 0 gives ListItem and 3
			// gives ListItemAlt, striping the list.
			this.CssClass = Index % 2 == 0 ? "ListItem" : "ListItemAlt";

			CheckBox = new CheckBox()
			{
				ID = Name + "ListItemCheckbox",
				CssClass = "ListItemCheckbox",
				Text = string.Empty
			};

			this.Attributes.Add("i", Index.ToString());
			checkBoxCell.CssClass = "CheckboxCell";
			checkBoxCell.Controls.Add(CheckBox);

			string labelText = ResourceManager.GetGlobalResourceString(TaskResourceID);

			taskLabel = new HyperLink()
			{
				ID = Name + "ListItemLabel",
				CssClass = "ListItemLabel",
				Text = labelText,
				NavigateUrl = LinkHref,
				Target = "_blank"
			};
			labelCell.Controls.Add(taskLabel);


			this.Controls.Add(checkBoxCell);
			this.Controls.Add(labelCell);
		}
		#endregion
	}
}
