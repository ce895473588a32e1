/*
 * Produces design-time markup: it casts the component to GlobalizedLabel and shows a boxed
 * placeholder. The placeholder reads '$ID+' when the auto flag is set; otherwise it shows the
 * resource ID, prefixed with '$' when pageLevel is set.
 */
using System;
using System.ComponentModel;
using System.ComponentModel.Design;
using System.Web;
using System.Web.SessionState;
using System.Web.UI;
using System.Web.UI.WebControls;
using System.Web.UI.HtmlControls;
using System.Web.UI.Design;
using System.Globalization; 

using EvbeDex.Web.Controls; 

namespace EvbeDex.Web.Controls { 
	/// <summary>
	/// Custom designer for globalized labels.  Tells Visual Studio how
	/// to display the control within the environment.
	/// </summary>
	public class GlobalizedHyperLinkDesigner : ControlDesigner {
		public override String GetDesignTimeHtml() {
			GlobalizedLabel ctl			= (GlobalizedLabel)this.Component;
			if (ctl.auto)
				return String.Format(CultureInfo.InvariantCulture, " <div style=\"border: 1px solid black; background-color:cyan; color: black\"><u>[<i>${0}+</i>]</u></div> ", ctl.ID);
			else
				return String.Format(CultureInfo.InvariantCulture, " <div style=\"border: 1px solid black; background-color:cyan; color: black\"><u>[<i>{0}{1}</i>]</u></div> ", (ctl.pageLevel ? "$" : ""), ctl.resourceID);
		}
	}
}
