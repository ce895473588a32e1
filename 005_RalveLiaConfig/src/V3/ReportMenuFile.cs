/*
 * Deserializes the report menu XML with XmlSerializer into sections, each holding items that pair
 * a display name with a report ID.
 */
using System.Collections.Generic;
using System.IO;
using System.Xml.Serialization;

namespace RalveLia.Config.V3 {
	/// <summary>
	/// The report menu: sections of report items, read from
	/// &lt;ReportMenu&gt;&lt;Section name=".."&gt;&lt;Item name=".." reportId=".."/&gt;&lt;/Section&gt;&lt;/ReportMenu&gt;.
	/// </summary>
	[XmlRoot("ReportMenu")]
	public class ReportMenuFile {
		/// <summary>
		/// Each Section child of the root becomes one entry, in file order, with no wrapping
		/// element.
		/// </summary>
		[XmlElement("Section")]
		public List<ReportMenuSection> ReportSections=new List<ReportMenuSection>();

		public static ReportMenuFile Load(string filePath) {
			using(FileStream fs=File.OpenRead(filePath)) {
				return (ReportMenuFile)new XmlSerializer(typeof(ReportMenuFile)).Deserialize(fs);
			}
		}
	}

	public class ReportMenuSection {
		[XmlAttribute] public string name="";
		[XmlElement("Item")] public ReportMenuFileItem[] reportItems=new ReportMenuFileItem[0];
	}

	public class ReportMenuFileItem {
		[XmlAttribute] public string name="";
		[XmlAttribute] public string reportId="";
	}
}
