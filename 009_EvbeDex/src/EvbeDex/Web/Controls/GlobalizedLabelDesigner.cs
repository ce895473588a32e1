using System;
using System.Web.UI.Design;
using System.Globalization; 

namespace EvbeDex.Web.Controls { 
	/// <summary>
	/// Custom designer for globalized labels.  Tells Visual Studio how
	/// to display the control within the environment.
	/// </summary>
	public class GlobalizedLabelDesigner : ControlDesigner {
		public override String GetDesignTimeHtml() {
			// Auto mode shows "$ID+"; otherwise "$" marks a page-level resource.
			GlobalizedLabel ctl			= this.Component as GlobalizedLabel;
			if (ctl == null)
				return base.GetDesignTimeHtml();
			if (ctl.auto)
				return String.Format(CultureInfo.InvariantCulture, " <div style=\"border: 1px solid black; background-color:cyan; color: black\">[<i>${0}+</i>]</div> ", ctl.ID);
			return String.Format(CultureInfo.InvariantCulture, " <div style=\"border: 1px solid black; background-color:cyan; color: black\">[<i>{0}{1}</i>]</div> ", (ctl.pageLevel ? "$" : ""), ctl.resourceID);
		}
	}
}
