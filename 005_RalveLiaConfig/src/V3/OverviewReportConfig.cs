/*
 * Deserializes an overview report file with XmlSerializer into reports, each an ordered list of
 * chart and table items. Load then indexes the reports by ID in a case-insensitive dictionary.
 * Charts and tables share a title, a column span and the name of the query table they read. Tables
 * add their columns, and charts their axis columns and render settings.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Xml.Serialization;

namespace RalveLia.Config.V3.OverviewReportConfigFile {
	/// <summary>
	/// The overview reports of an overview report file, by ID:
	/// &lt;OverviewReports&gt;&lt;Report ID=".." Title=".." Query=".."&gt;&lt;Chart .../&gt;&lt;Table ...&gt;&lt;Column .../&gt;&lt;/Table&gt;&lt;/Report&gt;&lt;/OverviewReports&gt;
	/// </summary>
	[XmlRoot("OverviewReports")]
	public class OverviewReportConfig {
		[XmlElement("Report")]
		public List<OverviewReportDefinition> Reports=new List<OverviewReportDefinition>();

		/// <summary>
		/// Not serialized; only Load fills it, so a config built or deserialized another way has it
		/// empty.
		/// </summary>
		[XmlIgnore]
		public Dictionary<string, OverviewReportDefinition> Definitions=new Dictionary<string, OverviewReportDefinition>(StringComparer.OrdinalIgnoreCase);

		public static OverviewReportConfig Load(string filePath) {
			OverviewReportConfig config;
			using(FileStream fs=File.OpenRead(filePath)) {
				config=(OverviewReportConfig)new XmlSerializer(typeof(OverviewReportConfig)).Deserialize(fs);
			}
			foreach(OverviewReportDefinition def in config.Reports) {
				// This uses the indexer, so a later report whose ID matches an earlier one in any
				// letter case replaces it instead of throwing.
				config.Definitions[def.ID]=def;
			}
			return config;
		}
	}

	public class OverviewReportDefinition {
		[XmlAttribute] public string ID="";
		[XmlAttribute] public string Title="";
		/// <summary>
		/// The service function that returns every table the items read.
		/// </summary>
		[XmlAttribute] public string Query="";
		/// <summary>
		/// The element name picks the subclass: a Chart element becomes an OverviewChartDefinition
		/// and a Table element an OverviewTableDefinition, kept in file order.
		/// </summary>
		[XmlElement("Chart", typeof(OverviewChartDefinition)), XmlElement("Table", typeof(OverviewTableDefinition))]
		public List<OverviewItemDefinition> Items=new List<OverviewItemDefinition>();
	}

	public class OverviewItemDefinition {
		[XmlAttribute] public string Title="";
		[XmlAttribute] public int ColSpan=1;
		[XmlAttribute] public string QueryTableName="";
	}

	public class OverviewChartDefinition : OverviewItemDefinition {
		[XmlAttribute] public string RenderEngine="DEFAULT";
		[XmlAttribute] public string RenderInfo="";
		[XmlAttribute] public string XColumn="";
		/// <summary>
		/// It has no default, so it stays null when the attribute is absent, unlike the other
		/// string attributes.
		/// </summary>
		[XmlAttribute] public string XRenderEngine;
		/// <summary>
		/// The text of each YColumn child element becomes one entry.
		/// </summary>
		[XmlElement("YColumn")] public List<string> yColumns=new List<string>();
		[XmlAttribute] public int ColorIndexStart=0;
		[XmlAttribute] public bool AllowPointColors=false;
	}

	public class OverviewTableDefinition : OverviewItemDefinition {
		[XmlAttribute] public bool ShowRank=true;
		[XmlElement("Column")] public List<OverviewColumnDefinition> Columns=new List<OverviewColumnDefinition>();
	}

	public class OverviewColumnDefinition {
		[XmlAttribute] public string ColumnName="";
		[XmlAttribute] public string Header="";
		[XmlAttribute] public string RenderEngine="TEXT";
	}
}
