/*
 * Shows a sortable grid of the current state of every configured server, one row per server.
 * RefreshGrid loads the server list, and GetStatus starts one background thread per server; each
 * thread's StatusGetter asks that server for its memory, busiest site and query metrics. Threads
 * still running after their join are aborted, and their servers keep the timed-out status that
 * ServerStatusInfo starts with. The combined list is cached for two minutes under CacheKey, so
 * sorting within that window reuses it, while the Refresh button removes the entry to force new
 * checks. The sort expression lives in view state so it survives postbacks.
 */
namespace SSWeb.Admin
{
	#region Imports
	using System;
	using System.Collections.Generic;
	using System.Linq;
	using System.Linq.Dynamic.Core;
	using System.Threading;
	using System.Web;
	using System.Web.UI.WebControls;
	using RalveLia.Config.ConfigFiles;
	using RalveLia.Config.Remoting.POCO;

	using EvbeDex.Common.IO.Logging;
	using EvbeDex.HyperControls;
	using EvbeDex.Web.WebControls;

	using SSWeb.HelperClasses;
	using SSWeb.HelperClasses.Utility;
	#endregion

	/// <summary>
	///    Summary description for frmServerStatus.
	/// </summary>
	public partial class frmServerStatus : CustomPage
	{
		#region Member variables

		/// <summary>
		/// Cache key for the object.
		/// </summary>
		public const string CacheKey = "frmServerStatus.aspx_ServerStatusList";
		#endregion

		#region custom attributes
		/// <summary>
		/// Gets or sets the sort string for grid.
		/// </summary>
		/// <value>The sort string.</value>
		private string SortString
		{
			get
			{
				// Held in view state so the grid keeps its sort across postbacks; it is null until
				// the first load sets it.
				return (string)ViewState["___SortString"];
			}
			set
			{
				ViewState["___SortString"] = value;
			}
		}
		#endregion

		#region Event Handlers
		protected override void OnInit(EventArgs e)
		{
			// Handlers are wired here in code; Page_Load runs only because it is attached to Load
			// below.
			this.HyperGrid1.SortChanged += new HyperGrid.SortChangedEventHandler(this.HyperGrid1_SortChanged);
			this.btnRefresh.Click += new System.EventHandler(this.Refresh_Click);
			this.Load += new EventHandler(this.Page_Load);
			HyperGrid1.IsStaticGrid = true;
			HyperGrid1.CssClass += " static";
			base.OnInit(e);
		}
		/// <summary>
		/// Handles the Load event of the Page control.
		/// </summary>
		/// <param name="sender">The source of the event.</param>
		/// <param name="e">The <see cref="System.EventArgs"/> instance containing the event data.</param>
		private void Page_Load(object sender, EventArgs e)
		{
			Title = Strings.MENU.ServerStatus;
			if (!IsPostBack)
			{
				// The first request sorts by server name ascending; later requests keep the sort
				// the grid chose.
				SortString = "Name asc";
				this.RefreshGrid();
			}
		}

		/// <summary>
		/// Handles the SortChanged event of the HyperGrid1 control.
		/// </summary>
		/// <param name="sender">The source of the event.</param>
		/// <param name="args">The <see cref="EvbeDex.HyperControls.HyperGrid.SortChangedEventArgs"/> instance containing the event data.</param>
		private void HyperGrid1_SortChanged(object sender, HyperGrid.SortChangedEventArgs args)
		{
			// The grid hands back an order expression, which RefreshGrid applies to the status
			// list through Dynamic LINQ.
			SortString = args.SortString;
			RefreshGrid();
		}

		/// <summary>
		/// Handles the Click event of the Refresh control.
		/// </summary>
		/// <param name="sender">The source of the event.</param>
		/// <param name="e">The <see cref="System.EventArgs"/> instance containing the event data.</param>
		private void Refresh_Click(object sender, EventArgs e)
		{
			// Dropping the cached list makes GetStatus query every server again instead of
			// returning results up to two minutes old.
			HttpContext.Current.Cache.Remove(CacheKey);
			this.RefreshGrid();
		}
		#endregion

		#region Grid Function
		/// <summary>
		/// Refreshes the grid.
		/// </summary>
		private void RefreshGrid()
		{
			HyperGrid1.SortString = this.SortString;
			// Columns are rebuilt on each refresh. AutoSort names the property used when that
			// column is sorted; the combined memory column sorts by HighMemory alone.
			HyperGrid1.Columns = new List<HGDataColumn>(
			new HGDataColumn[]
			{
				new HGDataColumn("Name", GlobalStrings.ServerName)
				{
					AutoSort = "Name",
					HorizontalAlign = HorizontalAlign.Left
				},
				new HGDataColumn("StatusString", GlobalStrings.Status)
				{									
					AutoSort = "StatusString",
					HorizontalAlign = HorizontalAlign.Center
				},
				new HGDataColumn("HighLowCurrentString", GlobalStrings.HighCurrentLow)
				{
					AutoSort = "HighMemory",
					HorizontalAlign = HorizontalAlign.Center
				},
				new HGDataColumn("HighSite", GlobalStrings.HighSite)
				{
					AutoSort = "HighSite",
					HorizontalAlign = HorizontalAlign.Left
				},
				new HGDataColumn("RunningQueries", GlobalStrings.Queries)
				{
					AutoSort = "RunningQueries",
					HorizontalAlign = HorizontalAlign.Center
				}
			});

			// GetStatus returns one entry per configured server, cached or freshly queried, and
			// OrderBy parses the sort string, such as "Name asc", into a sort over the entry
			// properties.
			var dataQueryable =  GetStatus(ConfigServer.GetAll()).AsQueryable().OrderBy(SortString).ToList();
			((EvbeDex.MasterPages.V5.Inner)this.Master).SetSecondaryTitle(String.Format(GlobalStrings.GridCounter, dataQueryable.Count));

			HyperGrid1.DataSource = dataQueryable;
			HyperGrid1.DataBind();
		}
		#endregion

		#region Creating Status Return Object

		/// <summary>
		/// One row of the grid. Status holds one of the numeric code strings below, or free text
		/// that is shown as it is.
		/// </summary>
		[Serializable]
		private class ServerStatusInfo
		{
			public ServerStatusInfo()
			{
				// A server whose worker never reports back keeps this red timed-out markup, which
				// StatusString passes through unchanged.
				this.Status = string.Format("<font color=red>{0}</font>", GlobalStrings.TimedOut);
			}

			public int ID { get; set; }

			public string Name { get; set; }

			public string IP { get; set; }

			public double HighMemory { get; set; }

			public double LowMemory { get; set; }

			public double CurrentMemory { get; set; }

			public string HighLowCurrentString
			{ 
				get
				{ 
					// The order is high, current, low, in whole megabytes with group separators;
					// for example, 1234.6, 800 and 12 give "1,235 / 800 / 12" under a culture that
					// uses commas.
					return string.Format("{0:N0} / {1:N0} / {2:N0}", this.HighMemory, this.CurrentMemory, this.LowMemory);
				}
			}

			public int? HighSiteID { get; set; }

			public string HighSiteName { get; set; }

			public string HighSite
			{ 
				get
				{
					// Without a high-memory site ID, the column shows the not-applicable text even
					// if a name is set.
					if (this.HighSiteID.HasValue)
					{
						return string.Format("{0} ({1})", this.HighSiteName, this.HighSiteID);
					}
					else
					{ 
						return GlobalStrings.NA;
					}
				}
			}

			public int RunningQueries { get; set; }

			public const string StatusRunning = "1";
			public const string StatusMrsnotauthorized = "2";
			public const string StatusServerpaused = "3";
			public const string StatusNotrunning = "4";
			public const string StatusNotavailable = "5";
			public string Status { get; set; }

			public string StatusString
			{
				get {
					// Known codes map to localized labels, and the caution codes are wrapped in
					// styled markup; anything else, such as the timed-out default, is shown raw.
					switch (this.Status)
					{
						case StatusMrsnotauthorized:
						return string.Format("<font class=\"tiptextcaution\">{0}</font>", GlobalStrings.MRSNotAuthorized);
						case StatusServerpaused:
						return string.Format("<font class=\"tiptextcaution\">{0}</font>", GlobalStrings.Paused);
						case StatusNotrunning:
						return GlobalStrings.NotRunning;
						case StatusNotavailable:
						return GlobalStrings.NotAvailable;
						case StatusRunning:
						return GlobalStrings.Running;
						default:
						return this.Status;
					}
				}
			}

			public string StatusException { get; set; }
			public string StatusExceptionMessage { get; set; }
		}

		/// <summary>
		/// Carries one server's inputs into a worker thread and returns its ServerStatusInfo
		/// through Results, which stays null if DoWork does not finish.
		/// </summary>
		private class StatusGetter
		{
			public ServerStatusInfo Results;
			public string Name = "";
			public int ServerID;
			public string ServerIP;
			public string ServiceKey = "";
			public Thread Thd;

			public void DoWork()
			{
				ServerStatusInfo serverStatus = new ServerStatusInfo();
				serverStatus.ID = this.ServerID;
				serverStatus.IP = this.ServerIP;
				serverStatus.Name = this.Name;

				// Starts as running and is only downgraded by the checks below.
				var status = ServerStatusInfo.StatusRunning;
				try
				{
					// Servers that fail this check are not contacted and are reported as not
					// available.
					if (ServiceCheck.IsServerActive(this.ServerID))
					{
						var objTest = QueryHelperFunctions.GetServerOperationsObject(this.ServerIP, -1);
						ServerMetrics vals;

						using (new RemotingTracker())
						{
							vals = objTest.GetServerMetrics(this.ServiceKey);
						}

						// Byte counts become megabytes by dividing by 1024 × 1024; for example,
						// 524288000 bytes gives 500.
						serverStatus.HighMemory = vals.MemoryUsageHigh / 1048576.0;
						serverStatus.LowMemory = vals.MemoryUsageLow / 1048576.0;
						serverStatus.CurrentMemory = vals.MemoryUsageCurrent / 1048576.0;
						serverStatus.HighSiteID = vals.MemoryHighSiteID;
						serverStatus.HighSiteName = vals.MemoryHighSiteName;
						serverStatus.RunningQueries = vals.RunningQueries;

						if (!vals.MrsAuthorizationCodeOk)
						{
							status = ServerStatusInfo.StatusMrsnotauthorized;
						}

						// This is checked after authorization, so a server that is both paused and
						// unauthorized is reported as paused.
						if (vals.GatherPaused)
						{
							status = ServerStatusInfo.StatusServerpaused;
						}
					}
					else
					{
						status = ServerStatusInfo.StatusNotavailable;
					}
				}
				catch (Exception ex)
				{
					// A refused connection or a remoting timeout is read as the service not
					// running; any other error is reported as not available, and its details are
					// kept.
					if (ex.Message.IndexOfInvariant("actively refused") > -1 || ex.Message.IndexOfInvariant("did not properly respond after a period of time") > -1)
					{
						status = ServerStatusInfo.StatusNotrunning;
					}
					else
					{
						status = ServerStatusInfo.StatusNotavailable;
						serverStatus.StatusException = ex.ToString();
						serverStatus.StatusExceptionMessage = ex.Message;
					}
				}

				serverStatus.Status = status;
				// Written last, so the caller sees either a complete result or null.
				Results = serverStatus;
			}
		}

		/// <summary>
		/// Returns all of the server statuses.
		/// </summary>
		/// <param name="arr">The arr.</param>
		/// <returns></returns>
		private List<ServerStatusInfo> GetStatus(ConfigServer[] arr)
		{
			// A cached list younger than two minutes is returned as it is, without contacting any
			// server.
			List<ServerStatusInfo> list = HttpContext.Current.Cache[CacheKey] as List<ServerStatusInfo>;

			if (list != null)
			{
				return list;
			}

			List<StatusGetter> objTester = new List<StatusGetter>();

			//Spawn all worker threads to check server status
			foreach (ConfigServer server in arr)
			{
				var objCom = new StatusGetter()
					{
						ServiceKey = server.ServiceKey,
						ServerID = server.ID,
						ServerIP = server.IP,
						Name = server.Name
					};

				// Background threads do not keep the process alive; the thread name includes the
				// server ID.
				objCom.Thd = new Thread(objCom.DoWork) { IsBackground = true, Name = "AllServerDetail_" + server.ID };
				objCom.Thd.Start();
				objTester.Add(objCom);
			}

			//wait for all worker threads to complete
			foreach (StatusGetter objCom in objTester)
			{
				// Each join waits up to 65 seconds from the moment it is called, while the other
				// workers keep running in parallel.
				objCom.Thd.Join(65000);
			}
			foreach (StatusGetter objCom in objTester)
			{
				if (objCom.Thd.IsAlive)
				{
					// Workers still running are aborted; their Results stay null and are replaced
					// by timed-out entries below.
					objCom.Thd.Abort();
				}
			}

			Dictionary<int, ServerStatusInfo> threadResults = new Dictionary<int, ServerStatusInfo>();
			foreach (StatusGetter objCom in objTester)
			{
				// Keyed by server ID, so two configured servers that share an ID share the last
				// result written.
				threadResults[objCom.ServerID] = objCom.Results;
			}
			objTester.Clear();

			// Rebuilt in the configured order; a server with no result gets a fresh entry whose
			// status is the timed-out default.
			list = arr.Select(p =>
				{
					var ssi = threadResults.GetValueOrDefault(p.ID);
					if (ssi == null)
					{
						ssi = new ServerStatusInfo
						{
							Name = p.Name,
							ID = p.ID,
							IP = p.IP,
						};
					}
					return ssi;
				}).ToList();

			// Absolute expiry two minutes from now, with no sliding window.
			HttpContext.Current.Cache.Insert(CacheKey, list, null, DateTime.Now.AddMinutes(2), TimeSpan.Zero);

			return list;
		}
		#endregion
	}
}
