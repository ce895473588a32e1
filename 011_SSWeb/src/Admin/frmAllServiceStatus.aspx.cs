/*
 * Shows one grid row per configured server with its status, memory figures, busiest site and
 * running query count, and redirects non-enterprise installs to the sites page. The first load
 * sets the sort to "Name asc", and a sort change stores the new sort in ViewState; both rebuild
 * the grid. The Refresh button first drops the cached list. GetStatus returns the
 * application-cache list when present. Otherwise it starts one background thread per server
 * running StatusGetter.DoWork, waits for them, aborts any still running, and turns each result
 * hashtable into a ServerInfo row. The new list is then cached for two minutes for every visitor.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Web.UI.WebControls;
using EvbeDex.HyperControls;
using EvbeDex.Web.Controls;
using System.Threading;
using SSWeb.HelperClasses;
using RalveLia.Config;
using RalveLia.Config.Remoting.Interfaces; using RalveLia.Config.Remoting.POCO;
using System.Web;
using System.Linq;
using System.Linq.Dynamic.Core;
using Convert=System.Convert;
using System.Data;
using System.Web.UI;

namespace SSWeb.Admin
{
	public class frmAllServiceStatus : CustomPage
	{
		protected ButtonBarIcon btnRefresh;
		protected EvbeDex.Web.Controls.HyperContextMenu HyperContextMenu1;
		protected UpdatePanel UpdatePanel1;
		protected HyperGrid HyperGrid1;

		/// <summary>
		/// The list is kept in the application cache under this key, so all users share one
		/// snapshot until it expires or Refresh removes it.
		/// </summary>
		public const string CacheKey = "frmAllServiceStatus.aspx_ServerStatusList";
		/// <summary>
		/// The sort is kept in ViewState, so it survives postbacks without being stored on the
		/// server.
		/// </summary>
		private string SortString
		{
			get { return (string)ViewState["___SortString"]; }
			set { ViewState["___SortString"] = value; }
		}

		[Serializable]
		protected class ServerInfo
		{
			public string Name { get; set; }
			public int ID { get; set; }
			public string IP { get; set; }
			public string Status { get; set; }
			public double HighMemory { get; set; }
			public double LowMemory { get; set; }
			public double CurrentMemory { get; set; }

			public string HighLowCurrentString
			{
				// The figures are ordered high, current, low to match the column header, and N0
				// drops decimals. For example, 1536.4 shows as 1,536 with a culture group
				// separator.
				get { return string.Format("{0:N0} / {1:N0} / {2:N0}", HighMemory, CurrentMemory, LowMemory); }
			}

			public string HighSiteName { get; set; }
			public int? HighSiteID { get; set; }
			public int? RunningQueries { get; set; }
		}

		protected override void OnInit(EventArgs e)
		{
			HyperGrid1.SortChanged += new HyperGrid.SortChangedEventHandler(HyperGrid1_SortChanged);
			btnRefresh.Click += Refresh_Click;
			Load += new EventHandler(Page_Load);

			base.OnInit(e);
		}

		private void Page_Load(object sender, EventArgs e)
		{
			// Response.Redirect without a second argument ends the response, so the grid is never
			// built for these installs.
			if (!IsEnterprise)
				Response.Redirect("~/Admin/frmSites.aspx");

			if (!IsPostBack)
			{
				SortString = "Name asc";
				RefreshGrid();
			}
		}

		private void HyperGrid1_SortChanged(object sender, HyperGrid.SortChangedEventArgs args)
		{
			SortString = args.SortString;
			RefreshGrid();
		}

		private void Refresh_Click(object sender, EventArgs e)
		{
			// The entry is removed first so that GetStatus queries every server again instead of
			// returning the cached list.
			Cache.Remove(CacheKey);
			RefreshGrid();
		}

		private void RefreshGrid()
		{
			HyperGrid1.SortDownImg = SkinImages + "Misc/down.gif";
			HyperGrid1.SortUpImg = SkinImages + "Misc/up.gif";
			HyperGrid1.SortString = SortString;

			// Each AutoSort value names a ServerInfo property. The combined memory column sorts by
			// HighMemory because its display text is a string.
			HyperGrid1.Columns = new List<HGDataColumn>()
				{
					new HGDataColumn("Name", GlobalStrings.ServerName)
						{
							AutoSort = "Name",
							HorizontalAlign = HorizontalAlign.Left
						},
					new HGDataColumn("Status", GlobalStrings.Status)
						{
							AutoSort = "Status",
							HorizontalAlign = HorizontalAlign.Center
						},
					new HGDataColumn("HighLowCurrentString", GlobalStrings.HighCurrentLow)
						{
							AutoSort = "HighMemory",
							HorizontalAlign = HorizontalAlign.Center
						},
					new HGDataColumn("HighSiteName", EvbeDex.Common.ResourceManager.GetGlobalResourceString("@HighSiteName"))
						{
							AutoSort = "HighSiteName",
							HorizontalAlign = HorizontalAlign.Left
						},
					new HGDataColumn("HighSiteID", EvbeDex.Common.ResourceManager.GetGlobalResourceString("@HighSiteID"))
						{
							AutoSort = "HighSiteID",
							HorizontalAlign = HorizontalAlign.Center
						},
					new HGDataColumn("RunningQueries", GlobalStrings.Queries)
						{
							AutoSort = "RunningQueries",
							HorizontalAlign = HorizontalAlign.Center
						},
				};		

			List<ServerInfo> info = GetStatus(ConfigServer.GetAll());
			// Dynamic LINQ parses SortString, such as "Name asc", so it must name a ServerInfo
			// property.
			HyperGrid1.DataSource = info.AsQueryable().OrderBy(SortString);
			HyperGrid1.DataBind();
		}

		protected List<ServerInfo> GetStatus(ConfigServer[] arr)
		{
			List<ServerInfo> list = HttpContext.Current.Cache[CacheKey] as List<ServerInfo>;
			if (list != null)
				return list;

			list = new List<ServerInfo>();

			List<StatusGetter> status = new List<StatusGetter>();

			foreach (ConfigServer objConfigServer in arr)
			{
				// The page's string lookup is passed in as a delegate, so the worker thread can
				// build localized status text.
				var getter = new StatusGetter(new PageStringDelegate(PageString));
				getter.ServiceKey = objConfigServer.ServiceKey;
				getter.serverID = objConfigServer.ID;
				getter.serverIP = objConfigServer.IP;

				getter.thd = new Thread(getter.DoWork);
				getter.thd.IsBackground = true;
				getter.thd.Name = "AllServerDetail_" + objConfigServer.ID;

				getter.thd.Start();
				status.Add(getter);
			}

			foreach (StatusGetter getter in status)
			{
				// The joins run one after another. Each thread still alive when its turn comes
				// gets up to 65 seconds more, while threads that are already done return at once.
				getter.thd.Join(65000);
			}

			foreach (StatusGetter getter in status)
			{
				if (getter.thd.IsAlive)
				{
					// An aborted thread never assigns its results, so its server keeps the
					// timed-out status below.
					getter.thd.Abort();
				}
			}

			Dictionary<int, Hashtable> hashResults = new Dictionary<int, Hashtable>();
			foreach (StatusGetter getter in status)
			{
				hashResults[getter.serverID] = getter.results;
			}

			status.Clear();

			foreach (ConfigServer objConfigServer in arr)
			{
				// Each row starts as a red "timed out" entry and is replaced only when its thread
				// stored a result.
				ServerInfo info = new ServerInfo()
					{
						Name = objConfigServer.Name,
						ID = objConfigServer.ID,
						IP = objConfigServer.IP,
						Status = "<font color=red>" + GlobalStrings.TimedOut + "</font>",
					};

				if (hashResults[objConfigServer.ID] != null)
				{
					Hashtable statusResults = hashResults[objConfigServer.ID];

					info.Status = statusResults["StatusString"].ToString();

					// Memory figures are filled only for status "1" and are divided by 1,048,576.
					// For example, 2,147,483,648 becomes 2,048. Other states keep zero memory.
					if (statusResults["Status"].ToString() == "1")
					{
						//Running state
						info.HighMemory = Convert.ToDouble(statusResults["High"])/1048576.00;
						info.LowMemory = Convert.ToDouble(statusResults["Low"])/1048576.00;
						info.CurrentMemory = Convert.ToDouble(statusResults["Current"])/1048576.00;
						// The nullable columns are checked for both null and DBNull before
						// conversion, so they stay unset instead of throwing.
						if (statusResults["HighSiteID"] != null && !Convert.IsDBNull(statusResults["HighSiteID"]))
						{
							info.HighSiteID = Convert.ToInt32(statusResults["HighSiteID"]);
						}

						info.HighSiteName = statusResults["HighSiteName"].ToString();

						if (statusResults["RunningQueries"] != null && !Convert.IsDBNull(statusResults["RunningQueries"]))
						{
							info.RunningQueries = Convert.ToInt32(statusResults["RunningQueries"]);
						}

					}
				}
				list.Add(info);
			}
			// The expiration is an absolute two minutes with no sliding window, so repeated views
			// do not keep old data alive.
			HttpContext.Current.Cache.Insert(CacheKey, list, null, DateTime.Now.AddMinutes(2), TimeSpan.Zero);

			return list;
		}

		public delegate string PageStringDelegate(String id);

		/// <summary>
		/// Each instance queries one server on its own thread. The page reads only the results
		/// field after the joins.
		/// </summary>
		private class StatusGetter
		{
			/// <summary>
			/// The codes are strings because GetStatus compares the stored "Status" value's text
			/// with "1".
			/// </summary>
			public const string STATUS_RUNNING = "1";
			public const string STATUS_MRSNOTAUTHORIZED = "2";
			public const string STATUS_SERVERPAUSED = "3";
			public const string STATUS_NOTRUNNING = "4";
			public const string STATUS_NOTAVAILABLE = "5";

			private readonly PageStringDelegate PageString;

			public StatusGetter(PageStringDelegate PageStringFunction)
			{
				this.PageString = PageStringFunction;
			}

			public string ServiceKey = "";

			/// <summary>
			/// This stays null until DoWork finishes. The page treats null as a timeout.
			/// </summary>
			public Hashtable results;
			public int serverID;
			public string serverIP;
			public Thread thd;

			public void DoWork()
			{
				Hashtable objStatus = new Hashtable();

				string strStatus = STATUS_RUNNING;
				try
				{
					// Single quotes in the service key are doubled, so the key stays one SQL
					// string literal.
					string strSQL = "select * from server_memory_usage('" + (ServiceKey ?? "").Replace("'", "''") + "')";

					// The 60000 passed here is below the 65,000 ms Join, and an empty result makes
					// Rows[0] throw, which ends up in the NotAvailable branch.
					DataTable dt = ServiceCommunication.ExecuteQuery(serverIP, strSQL, new String[0], 60000).TableData;
					objStatus.Add("High", dt.Rows[0]["High"]);
					objStatus.Add("Low", dt.Rows[0]["Low"]);
					objStatus.Add("Current", dt.Rows[0]["Current"]);
					objStatus.Add("HighSiteID", dt.Rows[0]["HighSiteID"]);
					objStatus.Add("HighSiteName", dt.Rows[0]["HighSiteName"]);
					try
					{
						// A result without this column records "0" instead of failing the whole
						// status.
						objStatus.Add("RunningQueries", dt.Rows[0]["RunningQueries"]);
					}
					catch
					{
						objStatus.Add("RunningQueries", "0");
					}
					try
					{
						// A missing or non-boolean ValidMRS column is ignored, so the server still
						// counts as running.
						if (!(bool)dt.Rows[0]["ValidMRS"])
						{
							strStatus = STATUS_MRSNOTAUTHORIZED;
						}
					}
					catch
					{
					}
					try
					{
						// This check runs after the MRS check, so a paused server shows as paused
						// even when it is also unauthorized.
						if ((bool)dt.Rows[0]["GatherPaused"])
						{
							strStatus = STATUS_SERVERPAUSED;
						}
					}
					catch
					{
					}
				}
				catch (Exception ex)
				{
					// The two messages are matched case-insensitively and count as "not running".
					// Any other error is "not available" and keeps the exception text.
					if (ex.Message.ToLower().IndexOf("actively refused") > -1 || ex.Message.ToLower().IndexOf("did not properly respond after a period of time") > -1)
					{
						strStatus = STATUS_NOTRUNNING;
					}
					else
					{
						strStatus = STATUS_NOTAVAILABLE;
						objStatus["StatusException"] = ex.ToString();
						objStatus["StatusExceptionMessage"] = ex.Message;
					}

				}

				objStatus.Add("Status", strStatus);
				switch (strStatus)
				{
					case STATUS_RUNNING:
						objStatus["StatusString"] = PageString("Running");
						break;

					case STATUS_MRSNOTAUTHORIZED:
						// The two caution states wrap the localized text in the caution style. The
						// other states are plain text.
						objStatus["StatusString"] = "<font class=\"tiptextcaution\">" + PageString("MRSNotAuthorized") + "</font>";
						break;

					case STATUS_SERVERPAUSED:
						objStatus["StatusString"] = "<font class=\"tiptextcaution\">" + PageString("ServerPaused") + "</font>";
						break;

					case STATUS_NOTRUNNING:
						objStatus["StatusString"] = PageString("NotRunning");
						break;

					case STATUS_NOTAVAILABLE:
						objStatus["StatusString"] = PageString("NotAvailable");
						break;
				}
				// The whole table is assigned only at the end, so a reader never sees a partly
				// filled hashtable.
				results = objStatus;
			}
		}
	}
}
