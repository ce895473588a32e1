/*
 * Holds one report graph's settings as public fields: size, name, title, items, chart template and
 * border, with no items, a Solid border style and a border width of 2 by default.
 */
using System;
using System.Xml.Schema;
using System.Drawing;
using System.Web.UI.WebControls;

namespace RalveLia.Config {
	#region ConfigReportGraph
	public class ConfigReportGraph {
		public int graphWidth;
		public int graphHeight;
		public string graphName=String.Empty;
		public string graphTitle=String.Empty;
		public ConfigReportGraphItem[] graphItems=new ConfigReportGraphItem[0];
		public Color borderLineColor;
		public string borderLineStyle="Solid";
		public int borderLineWidth=2;
		public string chartTemplate=String.Empty;
		public ConfigReportGraph() {

		}
	}
	#endregion

}
