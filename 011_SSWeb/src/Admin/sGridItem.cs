/*
 * Builds the HTML for one table row showing a server's service settings, from a DataRow with the
 * columns that GetTheInfo creates. Init copies the name, ID and status, and parses the numeric
 * settings only when the status is "ok" in any case; a failed parse turns the status into "ERROR".
 * Render writes the name cell, then either one text input per setting and a priority dropdown, or
 * one red cell showing the status. AltRow switches the CSS classes used for alternating rows.
 */
using System;

namespace SSWeb.Admin
{
	public class sGridItem
	{
		private SSWeb.HelperClasses.CustomPage page;

		// strings
		public string Status = "OK";
		public string ServerName = "";
		
		// ints
		public int ServerID = 0;
		public int DefaultSessionTimeout = 0;
		public int DefaultMaxSessionsTrackedPerSite = 0;
		public int LogReaderTimeSlice = 0;
		public int LogReaderThreads = 0;
        public string Priority = "";
		public int WorkerRowsBeforeSleep = 0;
		public int WorkerSleepTime = 0;
		public int DebugLevel = 0;
		
		// bools
		public bool AltRow = true;

		/// <summary>
		/// The placeholders are {0} server ID, {1} setting name, {2} value and {3} width. ServerID
		/// 3 with LogReaderThreads 2 and width 3 gives name "txt:3:LogReaderThreads", value "2" and
		/// size "3".
		/// </summary>
		private string TextString =    "<td align=center class=\"datagriditem\"><input style=\"text-align: right\" name=\"txt:{0}:{1}\" id=\"txt:{0}:{1}\" type=text value=\"{2}\" size=\"{3}\" Columns=\"{3}\" /></td>";
		private string altTextString = "<td align=center class=\"datagridaltitem\"><input style=\"text-align: right\" name=\"txt:{0}:{1}\" id=\"txt:{0}:{1}\" type=text value=\"{2}\" size=\"{3}\" Columns=\"{3}\"  /></td>";

		#region Init functions

		public sGridItem()
		{}

		public sGridItem(System.Data.DataRow row, SSWeb.HelperClasses.CustomPage page)
		{
			Init(row, false, page);
		}

		public sGridItem(System.Data.DataRow row, bool AltRow, SSWeb.HelperClasses.CustomPage page)
		{
			Init(row, AltRow, page);
		}

		protected void Init(System.Data.DataRow row, bool AltRowIn, SSWeb.HelperClasses.CustomPage page)
		{
			this.page = page;
			AltRow = AltRowIn;
			ServerName = (string)row["ServerName"];
			// Convert handles both text and numbers; GetTheInfo's untyped columns store the ID as
			// a string such as "3".
			ServerID = Convert.ToInt32(row["ServerID"]);
			Status = (string)row["status"];

			if (Status.ToLower() == "ok")			
			{
				try
				{
					DefaultSessionTimeout = Convert.ToInt32(row["DefaultSessionTimeout"]);
					DefaultMaxSessionsTrackedPerSite = Convert.ToInt32(row["DefaultMaxSessionsTrackedPerSite"]);
					LogReaderTimeSlice = Convert.ToInt32(row["LogReaderTimeSlice"]);
					LogReaderThreads = Convert.ToInt32(row["LogReaderThreads"]);
                    // A row with no Priority column gets "BelowNormal". The value is kept as it
                    // is, and GenerateDDList matches it ignoring case.
                    if (row.Table.Columns.IndexOf("Priority") == -1) Priority = "BelowNormal"; else Priority = row["Priority"].ToString();
					WorkerRowsBeforeSleep = Convert.ToInt32(row["WorkerRowsBeforeSleep"]);
					WorkerSleepTime = Convert.ToInt32(row["WorkerSleepTime"]);
					DebugLevel = Convert.ToInt32(row["DebugLevel"]); 
				}
				catch
				{
					// A value that fails to convert, such as an empty string, turns the row into
					// the red status cell. Fields parsed before the failure keep their values.
					Status="ERROR";
				}
			}
		}
		#endregion	
	
		public static string Render(System.Data.DataRow row, SSWeb.HelperClasses.CustomPage page)
		{
			return Render(row, false, page);
		}

        
		public static string Render(System.Data.DataRow row, bool AltRow, SSWeb.HelperClasses.CustomPage page)
		{
			return new sGridItem(row, AltRow, page).ToString();
		}

		private string GenerateDDList()
		{
            return GenerateDDList(ServerID, Priority, AltRow);
		}
		
		private string GenerateDDList(int ServerID, string selectedValue, bool AltRow)
		{
            // Lowercased to match the option values. A priority that is none of the three marks no
            // option as selected.
            selectedValue = selectedValue.ToLower();
			System.Text.StringBuilder retVal=new System.Text.StringBuilder();

			string selString = "selected=\"selected\"";

            string[] priorities = new string[] { "idle", "belownormal", "normal" };
			retVal.Append("\r\n<td align=center>");

			retVal.AppendFormat("<select name=\"lst:{0}:Priority\" id=\"lst:{0}:Priority\">\r\n", ServerID);

            for(int i = 0; i < priorities.Length; i++)
                retVal.AppendFormat("<option {0} value=\"{1}\">{2}</option>\r\n", selectedValue == priorities[i] ? selString : "", priorities[i], page.PageString(priorities[i]));
			
			retVal.Append("</select>");
			retVal.Append("</td>\r\n");
			return retVal.ToString();
		}

		public override string ToString()
		{
			// Lets the static Render overloads produce the HTML with new
			// sGridItem(...).ToString().
			return this.Render();
		}
		
		protected string Render()
		{
			System.Text.StringBuilder retVal=new System.Text.StringBuilder();

			if(AltRow)
				retVal.Append("<tr class=\"datagridaltitem\">");
			else
				retVal.Append("<tr class=\"datagriditem\">");

			string tempString = TextString;
			if(AltRow)
			{
				// Alternate rows use the datatablealtitem class for the name cell and the
				// alternate input template. Both branches put the server ID in the span's title.
				retVal.AppendFormat("<td class=\"datatablealtitem\"><span title=\"{0}\">&nbsp;{1}&nbsp;&nbsp;</span></td>",ServerID,ServerName);
				tempString = altTextString;
			}
			else
			{
				retVal.Append("<td class=\"datagriditem\"><span title=\"" + ServerID + "\"" + ">&nbsp;" + ServerName + "&nbsp;&nbsp;</span></td>");
			}

			// Any case of "ok" renders the inputs. Otherwise one cell with colspan 99 shows the
			// status text in place of all the settings.
			if (Status.ToLower() == "ok")
			{	
				retVal.AppendFormat(tempString,ServerID,"DefaultSessionTimeout",DefaultSessionTimeout,4);
				retVal.AppendFormat(tempString,ServerID,"DefaultMaxSessionsTrackedPerSite",DefaultMaxSessionsTrackedPerSite,6);
				retVal.AppendFormat(tempString,ServerID,"LogReaderTimeSlice",LogReaderTimeSlice,4);
				retVal.AppendFormat(tempString,ServerID,"LogReaderThreads",LogReaderThreads,3);

				retVal.Append(GenerateDDList());				

				// The inputs come in a fixed order, with the priority dropdown between
				// LogReaderThreads and WorkerRowsBeforeSleep.
				retVal.AppendFormat(tempString,ServerID,"WorkerRowsBeforeSleep",WorkerRowsBeforeSleep,3);
				retVal.AppendFormat(tempString,ServerID,"WorkerSleepTime",WorkerSleepTime,3);
				retVal.AppendFormat(tempString,ServerID,"DebugLevel",DebugLevel,5); 
			}
			else
			{
				retVal.Append("<td bgcolor=red colspan = 99 align=center><font color=white><b>"+Status+"</b></font></td>");
			}
			retVal.Append("</tr>");
			return retVal.ToString();
		}
	}
}
