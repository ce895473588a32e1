/*
 * Renders an IP address report column. ModifyDataTable can add a "<column>_resolved" column whose
 * values come from the DNS cacher for the addresses in the leading rows, up to a configured count.
 * GetCellValue then prefers that resolved name over the raw address. RenderCell formats the value
 * as quoted CSV or tab-delimited text, space-padded plain text, or an HTML cell.
 */
using System.Data;
using System.Text;
using System.Web;
using RalveLia.Config;

namespace SSWeb.HelperClasses.TableRendering
{
	public class ColumnIPAddress : ColumnBase
	{
		public bool ResolveIPs;

		public ColumnIPAddress()
		{
			minWidth = 15;
		}

		public override void ModifyDataTable(DataTable dt)
		{
			if (ResolveIPs)
			{
				// Any exception here is swallowed, so rendering continues with whatever the table
				// already holds.
				try
				{
					ConfigSettings siteConfig = AppConfigFile.Settings;
					int numToResolve = siteConfig.DefaultNumberOfIPToResolve;
					// A setting of -1 means every row. A setting of 0 turns ResolveIPs off so that
					// GetCellValue never reads the resolved column.
					if (numToResolve == -1)
						numToResolve = dt.Rows.Count;
					if (numToResolve == 0)
					{
						ResolveIPs = false;
						return; // Users has disabled IP resolution
					}

					string newColumnName = ColumnName + "_resolved";
					var dataCol = new DataColumn();
					dataCol.ColumnName = newColumnName;
					dataCol.DataType = typeof (string);
					// The column is added only if absent, so a repeated call reuses it.
					if (dt.Columns.IndexOf(dataCol.ColumnName) == -1)
						dt.Columns.Add(dataCol);

					// Keying the table by address removes duplicates before lookup. Only the first
					// numToResolve rows are collected, but every row is then assigned from the
					// result.
					var ipsToResolve = new System.Collections.Hashtable();

					int i;
					for (i = 0; i < numToResolve && i < dt.Rows.Count; i++)
					{
						string val = (string) dt.Rows[i][ColumnName];
						ipsToResolve[val] = val;
					}

					var resolvedIPS = Global.dnsCacher.ResolveList(ipsToResolve, ColumnName);

					foreach (DataRow dr in dt.Rows)
					{
						dr[newColumnName] = resolvedIPS[dr[ColumnName]];
					}
				}
				catch
				{
				}
			}
		}

		public override void RenderCell(StringBuilder sb, int rowCounter, DataRow row)
		{
			_rowCounter = rowCounter;
			if (Renderer.DeliveryFormat == ReportDeliveryFormat.ExportCommaSeparated ||
			    Renderer.DeliveryFormat == ReportDeliveryFormat.ExportTabDelimited)
				sb.AppendFormat("\"{0}\"", GetCellValue(row, false).Replace("\"", "\"\""));
			else if (Renderer.DeliveryFormat == ReportDeliveryFormat.EmailPlainText)
			{
				string s = GetCellValue(row, false);
				sb.Append(s + " ");
				// The value is followed by one space and then padded to the column width. For
				// example, a 10-character value in a width-15 column gets 1 + 5 spaces.
				for (int i = s.Length; i < ColWidth(); i++)
					sb.Append(' ');
			}
			else
				sb.AppendFormat("<td class='{0}'>{1}</td>\r\n", GetCssString(), GetCellValue(row, true));
		}

		public override string GetCellValue(DataRow row, bool encode)
		{
			string ret;
			// When the helper reports the copy as complete, ret is kept as is, without resolution
			// or encoding.
			bool copyCompleted = CopyValueAndCheckForSpecialText(val(row).ToString(), out ret);
			if (copyCompleted == false)
			{
				string resolvedColname = ColumnName + "_resolved";

				if (ResolveIPs && row[resolvedColname] != null && row[resolvedColname].ToString() != "")
					ret = row[resolvedColname].ToString();

				if (encode == true)
					ret = HttpUtility.HtmlEncode(ret).Replace("&lt;br&gt;", "<br>").Replace("&lt;BR&gt;", "<br>");
			}
			// An empty result falls back to the raw, unencoded value.
			if (ret == null || ret == "")
				ret = val(row).ToString();
			if (Renderer.DeliveryFormat == ReportDeliveryFormat.EmailPlainText ||
			    Renderer.DeliveryFormat == ReportDeliveryFormat.ExportCommaSeparated ||
			    Renderer.DeliveryFormat == ReportDeliveryFormat.ExportTabDelimited)
				ret = ret.Replace("</i>", "").Replace("<i>", "");

			return ret;
		}
	}
}
