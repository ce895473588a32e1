/*
 * Describes one report table column and moves it to and from XML: LoadFromXml reads attributes of
 * the reader's current element over the field defaults, and SaveToXml writes a Column element that
 * leaves out values equal to those defaults. RenderEngine, which holds one of the
 * SPECIALCOLUMNTYPE values or another ColumnTypes name, picks the date format strings.
 */
using System;
using System.Xml;
using System.Xml.Schema;

namespace RalveLia.Config.V3 {
	#region TableColumn Class

	public class TableColumn {
		/// <summary>
		/// TEXT is also the RenderEngine default, which SaveToXml leaves out.
		/// </summary>
		public const string SPECIALCOLUMNTYPE_STRING="TEXT";
		public const string SPECIALCOLUMNTYPE_COUNTER="COUNTER";
		public const string SPECIALCOLUMNTYPE_COUNTER_NO_PERCENTS="COUNTER_NO_PERCENTS";
		public const string SPECIALCOLUMNTYPE_COUNTER_NUMPAGEVIEWS="COUNTER_NUMPAGEVIEWS";
		public const string SPECIALCOLUMNTYPE_URL="URL";
		public const string SPECIALCOLUMNTYPE_URL_POPUP="URL_POPUP";
		public const string SPECIALCOLUMNTYPE_URL_MINABLE="URL_MINABLE";
		public const string SPECIALCOLUMNTYPE_SERVERRESPONSECODE="RESPONSE_CODES";
		public const string SPECIALCOLUMNTYPE_IPADDRESS="IPADDRESS";

		public const string SPECIALCOLUMNTYPE_DATE_MONTH="DATE_MONTH";
		public const string SPECIALCOLUMNTYPE_DATE_DATE="DATE_DATE";
		public const string SPECIALCOLUMNTYPE_DATE_HOUROFDAY="DATE_HOUROFDAY";
		public const string SPECIALCOLUMNTYPE_DATE_DAYOFWEEK="DATE_DAYOFWEEK";
		public const string SPECIALCOLUMNTYPE_DATE_FULL="DATE_FULL";

		public string ColumnID="";
		public bool ShowTotal=false;
		public bool CanChart=false;
		public string HeaderResourceID="";
		public string SortString="";
		public string RenderEngine="TEXT";
		public string Units="";

		/// <summary>
		/// The render engines by name; RenderEngine holds one of them (in any case).
		/// </summary>
		public enum ColumnTypes {
			TEXT, STRING, NUMBER, COUNTER, COUNTER_NO_PERCENTS, COUNTER_NUMPAGEVIEWS, PERCENTAGE, SIZE, DURATION, GROUP,
			DATE, DATETIME, COLUMN_DATE, DATE_MONTH, DATE_DATE, DATE_HOUROFDAY, DATE_DAYOFWEEK, DATE_FULL,
			STAT, STATCLICKABLE, PAGE, HOST, URL, URL_POPUP, URL_MINABLE, RESPONSE_CODES, RESULT_CODE, IPADDRESS, IP_NUMBER, IP_ADDRESS,
			SEO_RANK, REFERERRALHOST, DATA_SITETUNINGISSUETYPE, DATA_SITETUNINGISSUEPRIORITY
		}

		/// <summary>
		/// Standard .NET date formats: d is the short date and t the short time pattern of the
		/// current culture; the match is case-sensitive, and every other engine, DATE_FULL
		/// included, gets an empty string.
		/// </summary>
		public string DateFormatStringLong {
			get {
				switch(this.RenderEngine) {
					case TableColumn.SPECIALCOLUMNTYPE_DATE_MONTH:
						return "MMMM, yyyy";
					case TableColumn.SPECIALCOLUMNTYPE_DATE_DATE:
						return "d";
					case TableColumn.SPECIALCOLUMNTYPE_DATE_HOUROFDAY:
						return "t";
					case TableColumn.SPECIALCOLUMNTYPE_DATE_DAYOFWEEK:
						return "dddd";
				}
				return "";
			}
		}
		/// <summary>
		/// Matches the long formats except for the abbreviated month with two-digit year and the
		/// abbreviated day name.
		/// </summary>
		public string DateFormatStringShort {
			get {
				switch(this.RenderEngine) {
					case TableColumn.SPECIALCOLUMNTYPE_DATE_MONTH:
						return "MMM yy";
					case TableColumn.SPECIALCOLUMNTYPE_DATE_DATE:
						return "d";
					case TableColumn.SPECIALCOLUMNTYPE_DATE_HOUROFDAY:
						return "t";
					case TableColumn.SPECIALCOLUMNTYPE_DATE_DAYOFWEEK:
						return "ddd";
						
				}
				return "";
			}
		}
		public TableColumn() {
			
		}
		/// <summary>
		/// Missing attributes keep the current values; an empty sortString or renderEngine is
		/// ignored too, while an empty columnID or units is taken as is. showTotal and canChart go
		/// through Convert.ToBoolean, which accepts only true or false in any case and throws on
		/// other text.
		/// </summary>
		public void LoadFromXml(XmlTextReader reader) {
			if(reader["columnID"]!=null) {
				this.ColumnID=reader["columnID"];
			}
			if(reader["headerResourceID"]!=null) {
				this.HeaderResourceID=reader["headerResourceID"];
			}
			if(reader["showTotal"]!=null) {
				this.ShowTotal=Convert.ToBoolean(reader["showTotal"]);
			}
			if(reader["canChart"]!=null) {
				this.CanChart=Convert.ToBoolean(reader["canChart"]);
			}
			if(reader["sortString"]!=null && reader["sortString"]!="") {
				this.SortString=reader["sortString"];
			}
			if(reader["renderEngine"]!=null && reader["renderEngine"]!="") {
				this.RenderEngine=reader["renderEngine"];
			}
			if(reader["units"]!=null) {
				this.Units=reader["units"];
			}
		}
		/// <summary>
		/// columnID is always written; the other attributes appear only when they differ from the
		/// field defaults, so a fresh TableColumn loading the element falls back to the same
		/// defaults.
		/// </summary>
		public void SaveToXml(XmlTextWriter writer) {
			writer.WriteStartElement("Column");
			writer.WriteAttributeString("columnID", this.ColumnID);
			if(this.HeaderResourceID.Length>0) {
				writer.WriteAttributeString("headerResourceID", this.HeaderResourceID);
			}
			if(this.ShowTotal) {
				// bool.ToString gives True, which Convert.ToBoolean in LoadFromXml reads back.
				writer.WriteAttributeString("showTotal", this.ShowTotal.ToString());
			}
			if(this.CanChart) {
				writer.WriteAttributeString("canChart", this.CanChart.ToString());
			}
			if(this.SortString.Length>0) {
				writer.WriteAttributeString("sortString", this.SortString);
			}
			if(this.RenderEngine!="" && this.RenderEngine!=TableColumn.SPECIALCOLUMNTYPE_STRING) {
				writer.WriteAttributeString("renderEngine", this.RenderEngine);
			}
			
			writer.WriteEndElement();
		}

	}

	#endregion
}
