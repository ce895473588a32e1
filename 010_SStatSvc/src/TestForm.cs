/*
 * A Windows Forms harness that starts and stops the service worker, runs SQL statistics queries in
 * process or over TCP remoting, and loads raw per-day request and session records into grids.
 * Named report templates live in a sorted list keyed by display name. button1 fills a template's
 * placeholders from the input controls and then sends the text down the same path as a hand-typed
 * query. Log messages arrive on the service thread through LogEntryAdded and are only buffered
 * there; timer1 copies that buffer into LogText on the UI thread. Loading the form subscribes to
 * the log and starts the service, and closing it stops the service if the Stop button shows it
 * running.
 */
using System;
using System.Drawing;
using System.Collections;
using System.Runtime.Remoting;
using System.ComponentModel;
using System.Windows.Forms;
using System.Runtime.Remoting.Channels;
using System.Runtime.Remoting.Channels.Tcp;

namespace SStatSvc
{
	/// <summary>
	/// Summary description for TestForm.
	/// </summary>
	public class TestForm : System.Windows.Forms.Form
	{
		private System.Windows.Forms.Label label1;
		private System.Windows.Forms.Label label2;
		private System.Windows.Forms.Label label3;
		private System.Windows.Forms.Label label4;
		private System.Windows.Forms.ComboBox queryNameBox;
		private System.Windows.Forms.DateTimePicker dateStart;
		private System.Windows.Forms.DateTimePicker dateStop;
		private System.Windows.Forms.Label label5;
		private System.Windows.Forms.TextBox SiteIDBox;
		private System.Windows.Forms.ComboBox rowsBox;
		private System.Windows.Forms.Button button1;
		private System.Windows.Forms.Timer timer1;
		private System.Windows.Forms.Button TestButton;
		private System.Windows.Forms.TextBox computerBox;
		private System.Windows.Forms.TabControl tabControl1;
		private System.Windows.Forms.TabPage tabPage1;
		private System.Windows.Forms.TabPage tabPage2;
		private System.Windows.Forms.TabPage tabPage3;
		private System.Windows.Forms.Panel panel6;
		private System.Windows.Forms.Panel panel3;
		private System.Windows.Forms.Label label6;
		private System.Windows.Forms.Label label7;
		private System.Windows.Forms.Label label8;
		private System.Windows.Forms.Label label9;
		private System.Windows.Forms.Button ViewerViewButton;
		private System.Windows.Forms.TextBox ViewerSiteID;
		private System.Windows.Forms.DateTimePicker ViewerDateStart;
		private System.Windows.Forms.ComboBox ViewerTable;
		private System.Windows.Forms.DateTimePicker ViewerDateStop;
		internal System.Windows.Forms.DataGrid ViewerGrid;
		private System.Windows.Forms.Panel panel5;
		internal System.Windows.Forms.DataGrid ViewerGrid2;
		private System.Windows.Forms.Button ViewerView2Button;
		private System.Windows.Forms.Splitter splitter1;
		private System.Windows.Forms.Splitter splitter2;
		/// <summary>
		/// Maps a display name to an SQL template with four placeholders that button1_Click
		/// replaces. SortedList keeps its keys sorted, so the combo shows names alphabetically, not
		/// in the order added. A second Add with an existing name would throw ArgumentException.
		/// </summary>
		private SortedList queries = new SortedList();

		public TestForm()
		{
			//
			// Required for Windows Form Designer support
			//
			InitializeComponent();

			// build an array of queries
			queries.Clear();
			// Each template calls a table-valued function. Dates are quoted during substitution,
			// while the site ID and row count are pasted in as raw text.
			queries.Add("Top Pages","select * from fTopPages(#!SITEID!#, #!STARTDATE!#, #!ENDDATE!#, #!SELECTNUM!#) order by hits desc");
			queries.Add("Top Documents","select * from fTopDocuments(#!SITEID!#, #!STARTDATE!#, #!ENDDATE!#, #!SELECTNUM!#) order by hits desc");
			queries.Add("Top Downloads","select * from fTopDownloads(#!SITEID!#, #!STARTDATE!#, #!ENDDATE!#, #!SELECTNUM!#) order by hits desc");
			queries.Add("Top Images","select * from fTopImages(#!SITEID!#, #!STARTDATE!#, #!ENDDATE!#, #!SELECTNUM!#) order by hits desc");
			queries.Add("Top Files","select * from fTopFiles(#!SITEID!#, #!STARTDATE!#, #!ENDDATE!#, #!SELECTNUM!#) order by hits desc");
			queries.Add("Top Dynamic Pages","select * from fTopDynamicPages(#!SITEID!#, #!STARTDATE!#, #!ENDDATE!#, #!SELECTNUM!#) order by hits desc");
			queries.Add("Top Directories","select * from fTopDirectories(#!SITEID!#, #!STARTDATE!#, #!ENDDATE!#, #!SELECTNUM!#) order by hits desc");
			queries.Add("Top Accessed File Types","select * from fUriStemExtensions(#!SITEID!#, #!STARTDATE!#, #!ENDDATE!#, #!SELECTNUM!#) order by hits desc");
			queries.Add("Top Entry Pages","select * from fTopEntryPages(#!SITEID!#, #!STARTDATE!#, #!ENDDATE!#, #!SELECTNUM!#) order by visits desc");
			queries.Add("Top Entry Files","select * from fTopEntryFiles(#!SITEID!#, #!STARTDATE!#, #!ENDDATE!#, #!SELECTNUM!#) order by visits desc");
			queries.Add("Top Exit Pages","select * from fTopExitPages(#!SITEID!#, #!STARTDATE!#, #!ENDDATE!#, #!SELECTNUM!#) order by visits desc");
			queries.Add("Top Paths","select * from fTopPaths(#!SITEID!#, #!STARTDATE!#, #!ENDDATE!#, #!SELECTNUM!#) order by visits desc");

			// These templates carry no order by clause, so rows come back in whatever order the
			// function yields them.
			queries.Add("Recent Visitors", "select * from fActiveSessions(#!SITEID!#, #!STARTDATE!#, #!ENDDATE!#, #!SELECTNUM!#)");
			queries.Add("Avg. Visit Length By Day", "select * from fAverageVisitLengthByDay(#!SITEID!#, #!STARTDATE!#, #!ENDDATE!#, #!SELECTNUM!#)");
			queries.Add("Avg. Visit Length By Week Day", "select * from fAverageVisitLengthByDayOfWeek(#!SITEID!#, #!STARTDATE!#, #!ENDDATE!#, #!SELECTNUM!#)");
			queries.Add("Avg. Visit Length By Month", "select * from fAverageVisitLengthByMonth(#!SITEID!#, #!STARTDATE!#, #!ENDDATE!#, #!SELECTNUM!#)");
			queries.Add("Top IPs", "select * from fClientIPs(#!SITEID!#, #!STARTDATE!#, #!ENDDATE!#, #!SELECTNUM!#)");
			queries.Add("Number of Visits by Views", "select * from fSessionPageViews(#!SITEID!#, #!STARTDATE!#, #!ENDDATE!#, #!SELECTNUM!#)");
			queries.Add("Top Authenticated Visitors", "select * from fUserName(#!SITEID!#, #!STARTDATE!#, #!ENDDATE!#, #!SELECTNUM!#)");
			queries.Add("Top Browsers", "select * from fBrowsers(#!SITEID!#, #!STARTDATE!#, #!ENDDATE!#, #!SELECTNUM!#)");
			queries.Add("Top Browsers with Versions", "select * from fBrowsersWithVersion(#!SITEID!#, #!STARTDATE!#, #!ENDDATE!#, #!SELECTNUM!#)");
			queries.Add("Top Platforms", "select * from fPlatforms(#!SITEID!#, #!STARTDATE!#, #!ENDDATE!#, #!SELECTNUM!#)");
			queries.Add("Top User Agents", "select * from fUserAgents(#!SITEID!#, #!STARTDATE!#, #!ENDDATE!#, #!SELECTNUM!#)");
			queries.Add("Top Visiting Spiders", "select * from fSpiders(#!SITEID!#, #!STARTDATE!#, #!ENDDATE!#, #!SELECTNUM!#)");

			queries.Add("Top Status codes", "select * from fProtocolStatus(#!SITEID!#, #!STARTDATE!#, #!ENDDATE!#, #!SELECTNUM!#)");
			queries.Add("Top 404 Errors", "select * from fURIStemText404Errors(#!SITEID!#, #!STARTDATE!#, #!ENDDATE!#, #!SELECTNUM!#)");
			queries.Add("Top 500 Errors", "select * from fURIStemText500Errors(#!SITEID!#, #!STARTDATE!#, #!ENDDATE!#, #!SELECTNUM!#)");

			queries.Add("Top Search Engines", "select * from fReferrerSearchEngines(#!SITEID!#, #!STARTDATE!#, #!ENDDATE!#, #!SELECTNUM!#)");
			queries.Add("Top Search Phrases", "select * from fReferrerSearchEnginePhrasesNoEngines(#!SITEID!#, #!STARTDATE!#, #!ENDDATE!#, #!SELECTNUM!#)");
			queries.Add("Top Search Engines and Phrases", "select * from fReferrerSearchEnginePhrases(#!SITEID!#, #!STARTDATE!#, #!ENDDATE!#, #!SELECTNUM!#)");
			queries.Add("Top Search Keywords", "select * from fReferrerSearchEngineKeywordsNoEngines(#!SITEID!#, #!STARTDATE!#, #!ENDDATE!#, #!SELECTNUM!#)");
			queries.Add("Top Search Engines and Keywords", "select * from fReferrerSearchEngineKeywords(#!SITEID!#, #!STARTDATE!#, #!ENDDATE!#, #!SELECTNUM!#)");

			queries.Add("Total VHSB by Month", "select * from fMonthlyTotals(#!SITEID!#, #!STARTDATE!#, #!ENDDATE!#, #!SELECTNUM!#)");
			queries.Add("Total VHSB by Weekday", "select * from fWeekdayTotals(#!SITEID!#, #!STARTDATE!#, #!ENDDATE!#, #!SELECTNUM!#)");
			queries.Add("Average VHSB by Weekday", "select * from fWeekdayAverages(#!SITEID!#, #!STARTDATE!#, #!ENDDATE!#, #!SELECTNUM!#)");
			queries.Add("Total VHSB by Day", "select * from fDailyTotals(#!SITEID!#, #!STARTDATE!#, #!ENDDATE!#, #!SELECTNUM!#)");
			queries.Add("Total VHSB by Hour", "select * from fHourlyTotals(#!SITEID!#, #!STARTDATE!#, #!ENDDATE!#, #!SELECTNUM!#)");
			queries.Add("Average VHSB by Hour", "select * from fHourlyAverages(#!SITEID!#, #!STARTDATE!#, #!ENDDATE!#, #!SELECTNUM!#)");

			queries.Add("Top Referring Sites", "select * from fReferrerHosts(#!SITEID!#, #!STARTDATE!#, #!ENDDATE!#, #!SELECTNUM!#)");
			queries.Add("Top Referring URLs", "select * from fReferrerURIs(#!SITEID!#, #!STARTDATE!#, #!ENDDATE!#, #!SELECTNUM!#)");
			// bind to combo
			this.queryNameBox.Items.Clear();
			// The keys enumerate in sorted order, so index 0 is the alphabetically first name, not
			// "Top Pages".
			foreach (string key in this.queries.Keys)
				this.queryNameBox.Items.Add(key);
			// Setting SelectedIndex to 0 needs at least one item, which the Adds above guarantee.
			// button1_Click relies on a selection existing.
			this.queryNameBox.SelectedIndex = 0;


		}

		/// <summary>
		/// Clean up any resources being used.
		/// </summary>
		protected override void Dispose(bool disposing)
		{
			// components owns timer1, so disposing it here also stops the log refresh ticks.
			if(disposing && components != null)
			{
				components.Dispose();
			}
			base.Dispose(disposing);
		}
		#region Windows Form Designer generated code
		internal System.Windows.Forms.StatusBar StatusBar1;
		internal System.Windows.Forms.DataGrid DataGrid1;
		internal System.Windows.Forms.Panel Panel4;
		internal System.Windows.Forms.TextBox LogText;
		internal System.Windows.Forms.Panel Panel1;
		internal System.Windows.Forms.TextBox QueryBox;
		internal System.Windows.Forms.Button ExecuteButton;
		internal System.Windows.Forms.Button StopServiceButton;
		internal System.Windows.Forms.Button StartServiceButton;
		/// <summary>
		/// Container passed to the Timer constructor; Dispose releases it.
		/// </summary>
		private System.ComponentModel.IContainer components;

		/// <summary>
		/// Required method for Designer support - do not modify
		/// the contents of this method with the code editor.
		/// </summary>
		private void InitializeComponent()
		{
			this.components = new System.ComponentModel.Container();
			System.Resources.ResourceManager resources = new System.Resources.ResourceManager(typeof(TestForm));
			this.StatusBar1 = new System.Windows.Forms.StatusBar();
			this.DataGrid1 = new System.Windows.Forms.DataGrid();
			this.Panel4 = new System.Windows.Forms.Panel();
			this.LogText = new System.Windows.Forms.TextBox();
			this.Panel1 = new System.Windows.Forms.Panel();
			this.tabControl1 = new System.Windows.Forms.TabControl();
			this.tabPage1 = new System.Windows.Forms.TabPage();
			this.StartServiceButton = new System.Windows.Forms.Button();
			this.StopServiceButton = new System.Windows.Forms.Button();
			this.tabPage2 = new System.Windows.Forms.TabPage();
			this.panel6 = new System.Windows.Forms.Panel();
			this.label4 = new System.Windows.Forms.Label();
			this.label1 = new System.Windows.Forms.Label();
			this.label2 = new System.Windows.Forms.Label();
			this.QueryBox = new System.Windows.Forms.TextBox();
			this.ExecuteButton = new System.Windows.Forms.Button();
			this.computerBox = new System.Windows.Forms.TextBox();
			this.label5 = new System.Windows.Forms.Label();
			this.TestButton = new System.Windows.Forms.Button();
			this.button1 = new System.Windows.Forms.Button();
			this.rowsBox = new System.Windows.Forms.ComboBox();
			this.SiteIDBox = new System.Windows.Forms.TextBox();
			this.dateStop = new System.Windows.Forms.DateTimePicker();
			this.dateStart = new System.Windows.Forms.DateTimePicker();
			this.queryNameBox = new System.Windows.Forms.ComboBox();
			this.label3 = new System.Windows.Forms.Label();
			this.tabPage3 = new System.Windows.Forms.TabPage();
			this.panel5 = new System.Windows.Forms.Panel();
			this.splitter1 = new System.Windows.Forms.Splitter();
			this.ViewerGrid2 = new System.Windows.Forms.DataGrid();
			this.ViewerGrid = new System.Windows.Forms.DataGrid();
			this.panel3 = new System.Windows.Forms.Panel();
			this.ViewerView2Button = new System.Windows.Forms.Button();
			this.label9 = new System.Windows.Forms.Label();
			this.ViewerDateStop = new System.Windows.Forms.DateTimePicker();
			this.label6 = new System.Windows.Forms.Label();
			this.label7 = new System.Windows.Forms.Label();
			this.ViewerViewButton = new System.Windows.Forms.Button();
			this.ViewerSiteID = new System.Windows.Forms.TextBox();
			this.ViewerDateStart = new System.Windows.Forms.DateTimePicker();
			this.ViewerTable = new System.Windows.Forms.ComboBox();
			this.label8 = new System.Windows.Forms.Label();
			this.timer1 = new System.Windows.Forms.Timer(this.components);
			this.splitter2 = new System.Windows.Forms.Splitter();
			((System.ComponentModel.ISupportInitialize)(this.DataGrid1)).BeginInit();
			this.Panel4.SuspendLayout();
			this.Panel1.SuspendLayout();
			this.tabControl1.SuspendLayout();
			this.tabPage1.SuspendLayout();
			this.tabPage2.SuspendLayout();
			this.panel6.SuspendLayout();
			this.tabPage3.SuspendLayout();
			this.panel5.SuspendLayout();
			((System.ComponentModel.ISupportInitialize)(this.ViewerGrid2)).BeginInit();
			((System.ComponentModel.ISupportInitialize)(this.ViewerGrid)).BeginInit();
			this.panel3.SuspendLayout();
			this.SuspendLayout();
			// 
			// StatusBar1
			// 
			this.StatusBar1.Location = new System.Drawing.Point(0, 616);
			this.StatusBar1.Name = "StatusBar1";
			this.StatusBar1.Size = new System.Drawing.Size(832, 22);
			this.StatusBar1.TabIndex = 11;
			// 
			// DataGrid1
			// 
			this.DataGrid1.AlternatingBackColor = System.Drawing.Color.Beige;
			this.DataGrid1.DataMember = "";
			this.DataGrid1.Dock = System.Windows.Forms.DockStyle.Fill;
			this.DataGrid1.FlatMode = true;
			this.DataGrid1.HeaderForeColor = System.Drawing.SystemColors.ControlText;
			this.DataGrid1.Location = new System.Drawing.Point(312, 0);
			this.DataGrid1.Name = "DataGrid1";
			this.DataGrid1.Size = new System.Drawing.Size(512, 254);
			this.DataGrid1.TabIndex = 7;
			// 
			// Panel4
			// 
			this.Panel4.Controls.Add(this.LogText);
			this.Panel4.Dock = System.Windows.Forms.DockStyle.Fill;
			this.Panel4.Location = new System.Drawing.Point(0, 288);
			this.Panel4.Name = "Panel4";
			this.Panel4.Size = new System.Drawing.Size(832, 328);
			this.Panel4.TabIndex = 15;
			// 
			// LogText
			// 
			this.LogText.BackColor = System.Drawing.SystemColors.Info;
			this.LogText.Dock = System.Windows.Forms.DockStyle.Fill;
			this.LogText.Font = new System.Drawing.Font("Courier New", 7F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((System.Byte)(0)));
			this.LogText.ForeColor = System.Drawing.SystemColors.InfoText;
			this.LogText.Location = new System.Drawing.Point(0, 0);
			this.LogText.Multiline = true;
			this.LogText.Name = "LogText";
			this.LogText.ScrollBars = System.Windows.Forms.ScrollBars.Both;
			this.LogText.Size = new System.Drawing.Size(832, 328);
			this.LogText.TabIndex = 0;
			this.LogText.Text = "";
			this.LogText.WordWrap = false;
			// 
			// Panel1
			// 
			this.Panel1.BackColor = System.Drawing.Color.Azure;
			this.Panel1.Controls.Add(this.tabControl1);
			this.Panel1.Dock = System.Windows.Forms.DockStyle.Top;
			this.Panel1.Location = new System.Drawing.Point(0, 0);
			this.Panel1.Name = "Panel1";
			this.Panel1.Size = new System.Drawing.Size(832, 280);
			this.Panel1.TabIndex = 12;
			// 
			// tabControl1
			// 
			this.tabControl1.Controls.Add(this.tabPage1);
			this.tabControl1.Controls.Add(this.tabPage2);
			this.tabControl1.Controls.Add(this.tabPage3);
			this.tabControl1.Dock = System.Windows.Forms.DockStyle.Fill;
			this.tabControl1.Location = new System.Drawing.Point(0, 0);
			this.tabControl1.Name = "tabControl1";
			this.tabControl1.SelectedIndex = 0;
			this.tabControl1.Size = new System.Drawing.Size(832, 280);
			this.tabControl1.TabIndex = 21;
			this.tabControl1.SelectedIndexChanged += new System.EventHandler(this.tabControl1_SelectedIndexChanged);
			// 
			// tabPage1
			// 
			this.tabPage1.Controls.Add(this.StartServiceButton);
			this.tabPage1.Controls.Add(this.StopServiceButton);
			this.tabPage1.Location = new System.Drawing.Point(4, 22);
			this.tabPage1.Name = "tabPage1";
			this.tabPage1.Size = new System.Drawing.Size(824, 46);
			this.tabPage1.TabIndex = 0;
			this.tabPage1.Text = "Control Service";
			// 
			// StartServiceButton
			// 
			this.StartServiceButton.BackColor = System.Drawing.Color.MediumSpringGreen;
			this.StartServiceButton.FlatStyle = System.Windows.Forms.FlatStyle.Popup;
			this.StartServiceButton.Font = new System.Drawing.Font("Microsoft Sans Serif", 9.75F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((System.Byte)(0)));
			this.StartServiceButton.Location = new System.Drawing.Point(8, 8);
			this.StartServiceButton.Name = "StartServiceButton";
			this.StartServiceButton.Size = new System.Drawing.Size(96, 32);
			this.StartServiceButton.TabIndex = 0;
			this.StartServiceButton.Text = "Start";
			this.StartServiceButton.Click += new System.EventHandler(this.StartServiceButton_Click);
			// 
			// StopServiceButton
			// 
			this.StopServiceButton.BackColor = System.Drawing.Color.Gainsboro;
			this.StopServiceButton.Enabled = false;
			this.StopServiceButton.FlatStyle = System.Windows.Forms.FlatStyle.Popup;
			this.StopServiceButton.Font = new System.Drawing.Font("Microsoft Sans Serif", 9.75F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((System.Byte)(0)));
			this.StopServiceButton.Location = new System.Drawing.Point(112, 8);
			this.StopServiceButton.Name = "StopServiceButton";
			this.StopServiceButton.Size = new System.Drawing.Size(96, 32);
			this.StopServiceButton.TabIndex = 1;
			this.StopServiceButton.Text = "Stop";
			this.StopServiceButton.Click += new System.EventHandler(this.StopServiceButton_Click);
			// 
			// tabPage2
			// 
			this.tabPage2.Controls.Add(this.DataGrid1);
			this.tabPage2.Controls.Add(this.panel6);
			this.tabPage2.Location = new System.Drawing.Point(4, 22);
			this.tabPage2.Name = "tabPage2";
			this.tabPage2.Size = new System.Drawing.Size(824, 254);
			this.tabPage2.TabIndex = 1;
			this.tabPage2.Text = "Execute Queries";
			// 
			// panel6
			// 
			this.panel6.BackColor = System.Drawing.SystemColors.InactiveCaptionText;
			this.panel6.Controls.Add(this.label4);
			this.panel6.Controls.Add(this.label1);
			this.panel6.Controls.Add(this.label2);
			this.panel6.Controls.Add(this.QueryBox);
			this.panel6.Controls.Add(this.ExecuteButton);
			this.panel6.Controls.Add(this.computerBox);
			this.panel6.Controls.Add(this.label5);
			this.panel6.Controls.Add(this.TestButton);
			this.panel6.Controls.Add(this.button1);
			this.panel6.Controls.Add(this.rowsBox);
			this.panel6.Controls.Add(this.SiteIDBox);
			this.panel6.Controls.Add(this.dateStop);
			this.panel6.Controls.Add(this.dateStart);
			this.panel6.Controls.Add(this.queryNameBox);
			this.panel6.Controls.Add(this.label3);
			this.panel6.Dock = System.Windows.Forms.DockStyle.Left;
			this.panel6.Location = new System.Drawing.Point(0, 0);
			this.panel6.Name = "panel6";
			this.panel6.Size = new System.Drawing.Size(312, 254);
			this.panel6.TabIndex = 13;
			// 
			// label4
			// 
			this.label4.Location = new System.Drawing.Point(16, 80);
			this.label4.Name = "label4";
			this.label4.Size = new System.Drawing.Size(72, 21);
			this.label4.TabIndex = 11;
			this.label4.Text = "Rows";
			this.label4.TextAlign = System.Drawing.ContentAlignment.MiddleRight;
			// 
			// label1
			// 
			this.label1.Location = new System.Drawing.Point(16, 8);
			this.label1.Name = "label1";
			this.label1.Size = new System.Drawing.Size(72, 21);
			this.label1.TabIndex = 8;
			this.label1.Text = "Site ID";
			this.label1.TextAlign = System.Drawing.ContentAlignment.MiddleRight;
			// 
			// label2
			// 
			this.label2.Location = new System.Drawing.Point(16, 32);
			this.label2.Name = "label2";
			this.label2.Size = new System.Drawing.Size(72, 21);
			this.label2.TabIndex = 9;
			this.label2.Text = "Date Range";
			this.label2.TextAlign = System.Drawing.ContentAlignment.MiddleRight;
			// 
			// QueryBox
			// 
			this.QueryBox.AcceptsReturn = true;
			this.QueryBox.Anchor = ((System.Windows.Forms.AnchorStyles)(((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Bottom) 
				| System.Windows.Forms.AnchorStyles.Left)));
			this.QueryBox.Font = new System.Drawing.Font("Courier New", 8.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((System.Byte)(0)));
			this.QueryBox.Location = new System.Drawing.Point(8, 144);
			this.QueryBox.Multiline = true;
			this.QueryBox.Name = "QueryBox";
			this.QueryBox.ScrollBars = System.Windows.Forms.ScrollBars.Vertical;
			this.QueryBox.Size = new System.Drawing.Size(288, 62);
			this.QueryBox.TabIndex = 3;
			this.QueryBox.Text = "select * from fplatforms(104, \'8/1/2002\', \'8/30/2002\') order by views desc";
			// 
			// ExecuteButton
			// 
			this.ExecuteButton.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Left)));
			this.ExecuteButton.BackColor = System.Drawing.Color.Blue;
			this.ExecuteButton.ForeColor = System.Drawing.Color.White;
			this.ExecuteButton.Location = new System.Drawing.Point(144, 214);
			this.ExecuteButton.Name = "ExecuteButton";
			this.ExecuteButton.Size = new System.Drawing.Size(152, 20);
			this.ExecuteButton.TabIndex = 2;
			this.ExecuteButton.Text = "Execute";
			this.ExecuteButton.Click += new System.EventHandler(this.ExecuteButton_Click);
			// 
			// computerBox
			// 
			this.computerBox.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Left)));
			this.computerBox.Location = new System.Drawing.Point(8, 214);
			this.computerBox.Name = "computerBox";
			this.computerBox.Size = new System.Drawing.Size(128, 20);
			this.computerBox.TabIndex = 20;
			this.computerBox.Text = "localhost";
			// 
			// label5
			// 
			this.label5.Location = new System.Drawing.Point(184, 32);
			this.label5.Name = "label5";
			this.label5.Size = new System.Drawing.Size(24, 16);
			this.label5.TabIndex = 15;
			this.label5.Text = "to";
			this.label5.TextAlign = System.Drawing.ContentAlignment.MiddleCenter;
			// 
			// TestButton
			// 
			this.TestButton.BackColor = System.Drawing.Color.Blue;
			this.TestButton.FlatStyle = System.Windows.Forms.FlatStyle.Flat;
			this.TestButton.ForeColor = System.Drawing.Color.White;
			this.TestButton.Location = new System.Drawing.Point(8, 112);
			this.TestButton.Name = "TestButton";
			this.TestButton.Size = new System.Drawing.Size(88, 24);
			this.TestButton.TabIndex = 19;
			this.TestButton.Text = "Test All";
			this.TestButton.Click += new System.EventHandler(this.TestButton_Click);
			// 
			// button1
			// 
			this.button1.BackColor = System.Drawing.Color.Blue;
			this.button1.FlatStyle = System.Windows.Forms.FlatStyle.Flat;
			this.button1.ForeColor = System.Drawing.Color.White;
			this.button1.Location = new System.Drawing.Point(96, 112);
			this.button1.Name = "button1";
			this.button1.Size = new System.Drawing.Size(200, 24);
			this.button1.TabIndex = 18;
			this.button1.Text = "Execute";
			this.button1.Click += new System.EventHandler(this.button1_Click);
			// 
			// rowsBox
			// 
			this.rowsBox.Items.AddRange(new object[] {
														 "1",
														 "10",
														 "25",
														 "50",
														 "100",
														 "500",
														 "0"});
			this.rowsBox.Location = new System.Drawing.Point(96, 80);
			this.rowsBox.Name = "rowsBox";
			this.rowsBox.Size = new System.Drawing.Size(88, 21);
			this.rowsBox.TabIndex = 17;
			this.rowsBox.Text = "100";
			// 
			// SiteIDBox
			// 
			this.SiteIDBox.Location = new System.Drawing.Point(96, 8);
			this.SiteIDBox.Name = "SiteIDBox";
			this.SiteIDBox.Size = new System.Drawing.Size(88, 20);
			this.SiteIDBox.TabIndex = 16;
			this.SiteIDBox.Text = "1";
			// 
			// dateStop
			// 
			this.dateStop.Format = System.Windows.Forms.DateTimePickerFormat.Short;
			this.dateStop.Location = new System.Drawing.Point(208, 32);
			this.dateStop.Name = "dateStop";
			this.dateStop.Size = new System.Drawing.Size(88, 20);
			this.dateStop.TabIndex = 14;
			// 
			// dateStart
			// 
			this.dateStart.Format = System.Windows.Forms.DateTimePickerFormat.Short;
			this.dateStart.Location = new System.Drawing.Point(96, 32);
			this.dateStart.Name = "dateStart";
			this.dateStart.Size = new System.Drawing.Size(88, 20);
			this.dateStart.TabIndex = 13;
			// 
			// queryNameBox
			// 
			this.queryNameBox.Location = new System.Drawing.Point(96, 56);
			this.queryNameBox.Name = "queryNameBox";
			this.queryNameBox.Size = new System.Drawing.Size(200, 21);
			this.queryNameBox.TabIndex = 12;
			this.queryNameBox.Text = "comboBox1";
			// 
			// label3
			// 
			this.label3.Location = new System.Drawing.Point(16, 56);
			this.label3.Name = "label3";
			this.label3.Size = new System.Drawing.Size(72, 21);
			this.label3.TabIndex = 10;
			this.label3.Text = "Query";
			this.label3.TextAlign = System.Drawing.ContentAlignment.MiddleRight;
			// 
			// tabPage3
			// 
			this.tabPage3.Controls.Add(this.panel5);
			this.tabPage3.Controls.Add(this.panel3);
			this.tabPage3.Location = new System.Drawing.Point(4, 22);
			this.tabPage3.Name = "tabPage3";
			this.tabPage3.Size = new System.Drawing.Size(824, 46);
			this.tabPage3.TabIndex = 2;
			this.tabPage3.Text = "SmarterLog Viewer";
			// 
			// panel5
			// 
			this.panel5.Controls.Add(this.splitter1);
			this.panel5.Controls.Add(this.ViewerGrid2);
			this.panel5.Controls.Add(this.ViewerGrid);
			this.panel5.Dock = System.Windows.Forms.DockStyle.Fill;
			this.panel5.Location = new System.Drawing.Point(312, 0);
			this.panel5.Name = "panel5";
			this.panel5.Size = new System.Drawing.Size(512, 46);
			this.panel5.TabIndex = 9;
			// 
			// splitter1
			// 
			this.splitter1.Dock = System.Windows.Forms.DockStyle.Top;
			this.splitter1.Location = new System.Drawing.Point(0, 136);
			this.splitter1.Name = "splitter1";
			this.splitter1.Size = new System.Drawing.Size(512, 8);
			this.splitter1.TabIndex = 10;
			this.splitter1.TabStop = false;
			// 
			// ViewerGrid2
			// 
			this.ViewerGrid2.AlternatingBackColor = System.Drawing.Color.Beige;
			this.ViewerGrid2.DataMember = "";
			this.ViewerGrid2.Dock = System.Windows.Forms.DockStyle.Fill;
			this.ViewerGrid2.FlatMode = true;
			this.ViewerGrid2.HeaderForeColor = System.Drawing.SystemColors.ControlText;
			this.ViewerGrid2.Location = new System.Drawing.Point(0, 136);
			this.ViewerGrid2.Name = "ViewerGrid2";
			this.ViewerGrid2.Size = new System.Drawing.Size(512, -90);
			this.ViewerGrid2.TabIndex = 9;
			// 
			// ViewerGrid
			// 
			this.ViewerGrid.AlternatingBackColor = System.Drawing.Color.Beige;
			this.ViewerGrid.DataMember = "";
			this.ViewerGrid.Dock = System.Windows.Forms.DockStyle.Top;
			this.ViewerGrid.FlatMode = true;
			this.ViewerGrid.HeaderForeColor = System.Drawing.SystemColors.ControlText;
			this.ViewerGrid.Location = new System.Drawing.Point(0, 0);
			this.ViewerGrid.Name = "ViewerGrid";
			this.ViewerGrid.Size = new System.Drawing.Size(512, 136);
			this.ViewerGrid.TabIndex = 8;
			// 
			// panel3
			// 
			this.panel3.BackColor = System.Drawing.SystemColors.InactiveCaptionText;
			this.panel3.Controls.Add(this.ViewerView2Button);
			this.panel3.Controls.Add(this.label9);
			this.panel3.Controls.Add(this.ViewerDateStop);
			this.panel3.Controls.Add(this.label6);
			this.panel3.Controls.Add(this.label7);
			this.panel3.Controls.Add(this.ViewerViewButton);
			this.panel3.Controls.Add(this.ViewerSiteID);
			this.panel3.Controls.Add(this.ViewerDateStart);
			this.panel3.Controls.Add(this.ViewerTable);
			this.panel3.Controls.Add(this.label8);
			this.panel3.Dock = System.Windows.Forms.DockStyle.Left;
			this.panel3.Location = new System.Drawing.Point(0, 0);
			this.panel3.Name = "panel3";
			this.panel3.Size = new System.Drawing.Size(312, 46);
			this.panel3.TabIndex = 0;
			// 
			// ViewerView2Button
			// 
			this.ViewerView2Button.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Left)));
			this.ViewerView2Button.BackColor = System.Drawing.Color.Blue;
			this.ViewerView2Button.FlatStyle = System.Windows.Forms.FlatStyle.Flat;
			this.ViewerView2Button.ForeColor = System.Drawing.Color.White;
			this.ViewerView2Button.Location = new System.Drawing.Point(200, 8);
			this.ViewerView2Button.Name = "ViewerView2Button";
			this.ViewerView2Button.Size = new System.Drawing.Size(96, 24);
			this.ViewerView2Button.TabIndex = 28;
			this.ViewerView2Button.Text = "View 2";
			this.ViewerView2Button.Click += new System.EventHandler(this.ViewerView2Button_Click);
			// 
			// label9
			// 
			this.label9.Location = new System.Drawing.Point(184, 32);
			this.label9.Name = "label9";
			this.label9.Size = new System.Drawing.Size(24, 16);
			this.label9.TabIndex = 27;
			this.label9.Text = "to";
			this.label9.TextAlign = System.Drawing.ContentAlignment.MiddleCenter;
			// 
			// ViewerDateStop
			// 
			this.ViewerDateStop.Format = System.Windows.Forms.DateTimePickerFormat.Short;
			this.ViewerDateStop.Location = new System.Drawing.Point(208, 32);
			this.ViewerDateStop.Name = "ViewerDateStop";
			this.ViewerDateStop.Size = new System.Drawing.Size(88, 20);
			this.ViewerDateStop.TabIndex = 26;
			// 
			// label6
			// 
			this.label6.Location = new System.Drawing.Point(16, 8);
			this.label6.Name = "label6";
			this.label6.Size = new System.Drawing.Size(72, 21);
			this.label6.TabIndex = 19;
			this.label6.Text = "Site ID";
			this.label6.TextAlign = System.Drawing.ContentAlignment.MiddleRight;
			// 
			// label7
			// 
			this.label7.Location = new System.Drawing.Point(16, 32);
			this.label7.Name = "label7";
			this.label7.Size = new System.Drawing.Size(72, 21);
			this.label7.TabIndex = 20;
			this.label7.Text = "Date Range";
			this.label7.TextAlign = System.Drawing.ContentAlignment.MiddleRight;
			// 
			// ViewerViewButton
			// 
			this.ViewerViewButton.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Left)));
			this.ViewerViewButton.BackColor = System.Drawing.Color.Blue;
			this.ViewerViewButton.FlatStyle = System.Windows.Forms.FlatStyle.Flat;
			this.ViewerViewButton.ForeColor = System.Drawing.Color.White;
			this.ViewerViewButton.Location = new System.Drawing.Point(96, 8);
			this.ViewerViewButton.Name = "ViewerViewButton";
			this.ViewerViewButton.Size = new System.Drawing.Size(96, 24);
			this.ViewerViewButton.TabIndex = 25;
			this.ViewerViewButton.Text = "View";
			this.ViewerViewButton.Click += new System.EventHandler(this.ViewerViewButton_Click);
			// 
			// ViewerSiteID
			// 
			this.ViewerSiteID.Location = new System.Drawing.Point(96, 8);
			this.ViewerSiteID.Name = "ViewerSiteID";
			this.ViewerSiteID.Size = new System.Drawing.Size(88, 20);
			this.ViewerSiteID.TabIndex = 24;
			this.ViewerSiteID.Text = "1";
			// 
			// ViewerDateStart
			// 
			this.ViewerDateStart.Format = System.Windows.Forms.DateTimePickerFormat.Short;
			this.ViewerDateStart.Location = new System.Drawing.Point(96, 32);
			this.ViewerDateStart.Name = "ViewerDateStart";
			this.ViewerDateStart.Size = new System.Drawing.Size(88, 20);
			this.ViewerDateStart.TabIndex = 23;
			// 
			// ViewerTable
			// 
			this.ViewerTable.Anchor = ((System.Windows.Forms.AnchorStyles)(((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Bottom) 
				| System.Windows.Forms.AnchorStyles.Left)));
			this.ViewerTable.DropDownStyle = System.Windows.Forms.ComboBoxStyle.Simple;
			this.ViewerTable.IntegralHeight = false;
			this.ViewerTable.Items.AddRange(new object[] {
															 "DATA - Lookup.QueryString",
															 "DATA - Lookup.Referrer",
															 "DATA - Lookup.UriStem",
															 "DATA - Lookup.UserAgent",
															 "DATA - Lookup.Username",
															 "DATA - Requests",
															 "DATA - Sessions",
															 "STATS - Activity",
															 "STATS - ClientIPs",
															 "STATS - EntryFiles",
															 "STATS - EntryPages",
															 "STATS - ExitPages",
															 "STATS - Paths",
															 "STATS - ProtocolStatus",
															 "STATS - ProtocolStatusDetail",
															 "STATS - Referrers",
															 "STATS - SessionLengths",
															 "STATS - SessionPageViews",
															 "STATS - UriStems",
															 "STATS - UserAgents",
															 "STATS - UserNames"});
			this.ViewerTable.Location = new System.Drawing.Point(96, 56);
			this.ViewerTable.Name = "ViewerTable";
			this.ViewerTable.Size = new System.Drawing.Size(200, 0);
			this.ViewerTable.TabIndex = 22;
			// 
			// label8
			// 
			this.label8.Location = new System.Drawing.Point(16, 56);
			this.label8.Name = "label8";
			this.label8.Size = new System.Drawing.Size(72, 21);
			this.label8.TabIndex = 21;
			this.label8.Text = "Table";
			this.label8.TextAlign = System.Drawing.ContentAlignment.MiddleRight;
			// 
			// timer1
			// 
			this.timer1.Enabled = true;
			this.timer1.Tick += new System.EventHandler(this.timer1_Tick);
			// 
			// splitter2
			// 
			this.splitter2.Dock = System.Windows.Forms.DockStyle.Top;
			this.splitter2.Location = new System.Drawing.Point(0, 280);
			this.splitter2.Name = "splitter2";
			this.splitter2.Size = new System.Drawing.Size(832, 8);
			this.splitter2.TabIndex = 16;
			this.splitter2.TabStop = false;
			// 
			// TestForm
			// 
			this.AutoScaleBaseSize = new System.Drawing.Size(5, 13);
			this.ClientSize = new System.Drawing.Size(832, 638);
			this.Controls.Add(this.Panel4);
			this.Controls.Add(this.splitter2);
			this.Controls.Add(this.Panel1);
			this.Controls.Add(this.StatusBar1);
			this.Name = "TestForm";
			this.Text = "TestForm";
			this.WindowState = System.Windows.Forms.FormWindowState.Minimized;
			this.Closing += new System.ComponentModel.CancelEventHandler(this.TestForm_Closing);
			this.Load += new System.EventHandler(this.TestForm_Load);
			this.LocationChanged += new System.EventHandler(this.TestForm_LocationChanged);
			((System.ComponentModel.ISupportInitialize)(this.DataGrid1)).EndInit();
			this.Panel4.ResumeLayout(false);
			this.Panel1.ResumeLayout(false);
			this.tabControl1.ResumeLayout(false);
			this.tabPage1.ResumeLayout(false);
			this.tabPage2.ResumeLayout(false);
			this.panel6.ResumeLayout(false);
			this.tabPage3.ResumeLayout(false);
			this.panel5.ResumeLayout(false);
			((System.ComponentModel.ISupportInitialize)(this.ViewerGrid2)).EndInit();
			((System.ComponentModel.ISupportInitialize)(this.ViewerGrid)).EndInit();
			this.panel3.ResumeLayout(false);
			this.ResumeLayout(false);

		}
		#endregion

		/// <summary>
		/// Start runs synchronously on the UI thread, so the window cannot paint until it returns.
		/// The Refresh calls force the status text to show before and clear after. Enabling Stop
		/// only afterwards makes StopServiceButton.Enabled the running flag that TestForm_Closing
		/// checks.
		/// </summary>
		private void StartServiceButton_Click(object sender, System.EventArgs e)
		{
			StartServiceButton.Enabled = false;
			StartServiceButton.BackColor = System.Drawing.Color.Gainsboro;
			StatusBar1.Text = "Starting Service...";
			this.Refresh();
			Control.ServiceWorker.StartService();
			StatusBar1.Text = "";
			this.Refresh();
			StopServiceButton.Enabled = true;
			StopServiceButton.BackColor = System.Drawing.Color.Salmon;
		}

		/// <summary>
		/// Mirror of StartServiceButton_Click: the Stop button is disabled before the blocking
		/// StopService call, and Start is re-enabled only once it returns.
		/// </summary>
		private void StopServiceButton_Click(object sender, System.EventArgs e)
		{
			StopServiceButton.Enabled = false;
			StopServiceButton.BackColor = System.Drawing.Color.Gainsboro;
			StatusBar1.Text = "Stopping Service...";
			this.Refresh();
			Control.ServiceWorker.StopService();
			StatusBar1.Text = "";
			this.Refresh();
			StartServiceButton.Enabled = true;
			StartServiceButton.BackColor = System.Drawing.Color.MediumSpringGreen;
		}

		/// <summary>
		/// The exact, case-sensitive text "localhost" or a blank box runs the query in process
		/// through SSQuery. Any other text, "LocalHost" included, is treated as a host name for
		/// remoting.
		/// </summary>
		private void ExecuteButton_Click(object sender, System.EventArgs e)
		{
			if( computerBox.Text == "localhost" || computerBox.Text.Trim().Length == 0 )
			{
				Communication.SSQuery q = new SStatSvc.Communication.SSQuery();
				try
				{
					// On failure the exception is only logged, and DataGrid1 keeps showing its
					// previous data source.
					DataGrid1.DataSource = q.ExecuteReturnDataTable( QueryBox.Text, new string[0] );
				}
				catch(Exception ex)
				{
					Utility.Log.Trace( ex );
				}
			}
			else
			{
				System.Data.DataTable dt = null;
				// use remoting
				try
				{
					string URL = string.Format( "tcp://{0}:50003/SSQuery", computerBox.Text.Trim() );
					// Activator.GetObject only builds a proxy. Connection errors surface at the
					// call on the next line, where the catch below logs them.
					RalveLia.Config.Remoting.Interfaces.IQuery Query = (RalveLia.Config.Remoting.Interfaces.IQuery)Activator.GetObject(
						typeof(RalveLia.Config.Remoting.Interfaces.IQuery), URL );
					dt = Query.ExecuteReturnDataTable( QueryBox.Text, new string[0] );
					if( dt == null )
						Utility.Log.Trace( "No Data Returned" );

				}
				catch(Exception ex)
				{
					Utility.Log.Trace( ex );

				}
				// Only the remote path adds this column, and only when the first column is named
				// day in any letter case. ToString("s") yields the sortable form, such as
				// 2002-08-01T00:00:00.
				if( dt != null && dt.Columns.Count > 0 && dt.Columns[ 0 ].ColumnName.ToLower() == "day" )
				{
					dt.Columns.Add( "dayAsString" );
					foreach( System.Data.DataRow dr in dt.Rows )
					{
						dr[ "dayAsString" ] = ((DateTime)dr[ "Day" ]).ToString( "s" );
					}
				}
				// Unlike the local path, a failed remote call leaves dt null, which clears the
				// grid.
				DataGrid1.DataSource = dt;
			}
		}

		/// <summary>
		/// Stops the service on close only if it is running, reusing the Stop handler so button
		/// state and status text stay consistent.
		/// </summary>
		private void TestForm_Closing(object sender, System.ComponentModel.CancelEventArgs e)
		{
			if( StopServiceButton.Enabled )
				StopServiceButton_Click( this, new EventArgs() );
		}

		/// <summary>
		/// Written by LogEntryAdded on the service thread and read by timer1_Tick on the UI thread.
		/// Nothing here clears it, so LogText holds every buffered message since the form was
		/// created.
		/// </summary>
		System.Text.StringBuilder logsb = new System.Text.StringBuilder();
		/// <summary>
		/// Drops messages whose DebugLevel is zero or negative, and those that start with "LogOnly"
		/// after trimming; for example, "  LogOnly: x" is skipped.
		/// </summary>
		public void LogEntryAdded(string message, int DebugLevel)
		{
			if( DebugLevel <= 0 )
				return;
			if( message.Trim().StartsWith( "LogOnly" ) )
				return;
			// this runs in the main service worker thread context!!
			// we can not do anything with this UI element or we will deadlock the main service chain (you can't
			//   make rpc calls into a single-threaded apartment making rpc calls)
			logsb.Append( message );
			// A multiline TextBox needs CRLF to start a new line, so each message shows on its own
			// line.
			logsb.Append( "\r\n" );
		}

		private void TestForm_LocationChanged(object sender, System.EventArgs e)
		{
		}

		/// <summary>
		/// Subscribes before starting the service so that messages logged during startup are
		/// buffered too. The null EventArgs is harmless because the Start handler never reads it.
		/// </summary>
		private void TestForm_Load(object sender, System.EventArgs e)
		{
			Utility.Log.LogEntryAdded += new SStatSvc.Utility.Log.LogEntryAddedDelegate( this.LogEntryAdded );
			this.StartServiceButton_Click( this, null );

		}

		/// <summary>
		/// Fills the selected template and executes it. With site 1, dates 8/1/2002 to 8/30/2002
		/// and rows 100, "Top Pages" becomes select * from fTopPages(1, '8/1/2002', '8/30/2002',
		/// 100) order by hits desc. The date text comes from ToShortDateString, so its format
		/// follows the current culture.
		/// </summary>
		private void button1_Click(object sender, System.EventArgs e)
		{
			string query = "";

			// Requires a selected item; the cast works because every value added in the
			// constructor is a string.
			query = (string)queries[ queryNameBox.SelectedItem.ToString() ];
			query = query.Replace( "#!SITEID!#", SiteIDBox.Text );
			query = query.Replace( "#!STARTDATE!#", "'" + dateStart.Value.ToShortDateString() + "'" );
			query = query.Replace( "#!ENDDATE!#", "'" + dateStop.Value.ToShortDateString() + "'" );
			query = query.Replace( "#!SELECTNUM!#", rowsBox.Text );
			// The final SQL goes into QueryBox, and Refresh paints it before ExecuteButton_Click
			// blocks. The query then takes the same local or remote route as typed text.
			QueryBox.Text = query;
			QueryBox.Refresh();
			this.ExecuteButton_Click( this, null );
		}

		/// <summary>
		/// Compares the full buffer with the box text on every tick and assigns only when they
		/// differ, which avoids repainting LogText on idle ticks.
		/// </summary>
		private void timer1_Tick(object sender, System.EventArgs e)
		{
			if( logsb.ToString() != this.LogText.Text )
				this.LogText.Text	= logsb.ToString();
		}

		/// <summary>
		/// Runs each template in turn with the current inputs. Each result replaces the previous
		/// one in DataGrid1, so only the last stays visible, while failures show up in the log.
		/// </summary>
		private void TestButton_Click(object sender, System.EventArgs e)
		{
			queryNameBox.SelectedIndex = 0;
			for (int i = 0; i < queryNameBox.Items.Count; i++)
			{
				queryNameBox.SelectedIndex = i;
				button1_Click( this, new EventArgs() );
				// Pumps pending messages so the grid, QueryBox and log can repaint between the
				// synchronous queries.
				Application.DoEvents();
			}
		}

		private void tabControl1_SelectedIndexChanged(object sender, System.EventArgs e)
		{
		
		}

		/// <summary>
		/// Builds a table from the local per-day files of the site whose SiteID text equals the
		/// trimmed ViewerSiteID. A table name without a case returns a single "No Data" row.
		/// Exceptions are logged, and whatever rows were added before the failure are still
		/// returned.
		/// </summary>
		private System.Data.DataTable ViewDT()
		{
			System.Data.DataTable dt = new System.Data.DataTable("Results");
			try
			{

				LogFiles.Smarter.Lookups.LookupSupport lookups;
				Config.SiteSettings si = null;
				// Linear scan over all site settings; if several match, the last one wins.
				foreach( Config.SiteSettings test in Control.ServiceWorker.AllSiteSettings )
					if( test.SiteID.ToString() == this.ViewerSiteID.Text.Trim() )
						si = test;
				// The selection is lowercased, so the case labels must be lowercase. Only the
				// Requests and Sessions entries have handlers.
				switch( this.ViewerTable.SelectedItem.ToString().ToLower() )
				{
					#region Requests
					// Rows.Add(object[]) assigns values by position, so this column order must
					// match the field order in the array below.
					case "data - requests":
						dt.Columns.Add( "SessionID", typeof( System.Int64 ) );
						dt.Columns.Add( "SessionHitIndex", typeof( System.Int32 ) );
						dt.Columns.Add( "ClientIPID", typeof( System.Int64 ) );
						dt.Columns.Add( "UsernameID", typeof( System.Int32 ) );
						dt.Columns.Add( "HostID", typeof( System.Int32 ) );
						dt.Columns.Add( "URIStemID", typeof( System.Int32 ) );
						dt.Columns.Add( "ServerDNSID", typeof( System.Int32 ) );
						dt.Columns.Add( "ClientDNSID", typeof( System.Int32 ) );
						dt.Columns.Add( "UserAgentID", typeof( System.Int32 ) );
						dt.Columns.Add( "SiteNameID", typeof( System.Int32 ) );
						dt.Columns.Add( "ComputerNameID", typeof( System.Int32 ) );
						dt.Columns.Add( "ReferrerID", typeof( System.Int32 ) );
						dt.Columns.Add( "LogTime", typeof( System.DateTime ) );
						dt.Columns.Add( "_URIQuery", typeof( System.String ) );
						dt.Columns.Add( "ProtocolStatus", typeof( System.Int32 ) );
						dt.Columns.Add( "Win32Status", typeof( System.Int32 ) );
						dt.Columns.Add( "BytesSent", typeof( System.Int32 ) );
						dt.Columns.Add( "BytesReceived", typeof( System.Int32 ) );
						dt.Columns.Add( "TimeTakenMS", typeof( System.Int32 ) );
						dt.Columns.Add( "CacheHit", typeof( LogFiles.CacheHitType ) );
						dt.Columns.Add( "Method", typeof( LogFiles.ProtocolMethod ) );
						dt.Columns.Add( "ServerIP", typeof( System.String ) );
						dt.Columns.Add( "ServerPort", typeof( System.Int32 ) );
						dt.Columns.Add( "Cookie", typeof( System.String ) );
						dt.Columns.Add( "ProtocolVersion", typeof( LogFiles.ProtocolVersion ) );
						dt.Columns.Add( "FirstHitOnThisURLForSession", typeof( System.Boolean ) );

						lookups = new LogFiles.Smarter.Lookups.LookupSupport( si );
						LogFiles.Smarter.SmarterLogFile sl = new LogFiles.Smarter.SmarterLogFile( si, lookups, si.FullSmarterLogPath);
						DateTime ff = this.ViewerDateStart.Value;
						// Both ends are inclusive, and one file is opened per day. For example,
						// 8/1 to 8/3 reads three days. The comparison uses the full DateTime
						// values, including the time of day carried over from the start picker.
						while( ff <= this.ViewerDateStop.Value )
						{
							// The same SmarterLogFile object is reused; Close at the end of each
							// day must run before the next Open.
							sl.Open( ff, System.IO.FileAccess.Read );
							// A null hit marks the end of the day's file; 949 advances the loop.
							LogFiles.Smarter.Hit hh = sl.ReadSmarterLogEntry();
							while( hh != null )
							{
								dt.Rows.Add( new object[] 
												{  
													hh.SessionID ,                
													hh.SessionHitIndex ,          
													hh.ClientIPID ,               
													hh.UsernameID ,               
													hh.HostID ,                   
													hh.URIStemID ,                
													hh.ServerDNSID ,              
													hh.ClientDNSID ,              
													hh.UserAgentID ,              
													hh.SiteNameID ,               
													hh.ComputerNameID ,           
													hh.ReferrerID ,               
													hh.LogTime ,                  
													hh._URIQuery ,                
													hh.ProtocolStatus ,           
													hh.Win32Status ,              
													hh.BytesSent ,                
													hh.BytesReceived ,            
													hh.TimeTakenMS ,              
													hh.CacheHit ,                 
													hh.Method ,                   
													hh.ServerIP ,                 
													hh.ServerPort ,               
													hh.Cookie ,                   
													hh.ProtocolVersion ,          
													hh.FirstHitOnThisURLForSession
												} );
								hh = sl.ReadSmarterLogEntry();
							}
							sl.Close();
							ff = ff.AddDays( 1 );
						}
						break;
					#endregion
					#region Sessions
					case "data - sessions":
						dt.Columns.Add( "SessionID", typeof( System.Int64 ) );
						dt.Columns.Add( "ClientIPID", typeof( System.Int64 ) );
						dt.Columns.Add( "HostID", typeof( System.Int32 ) );
						dt.Columns.Add( "ServerDNSID", typeof( System.Int32 ) );
						dt.Columns.Add( "ClientDNSID", typeof( System.Int32 ) );
						dt.Columns.Add( "UserAgentID", typeof( System.Int32 ) );
						dt.Columns.Add( "SiteNameID", typeof( System.Int32 ) );
						dt.Columns.Add( "ComputerNameID", typeof( System.Int32 ) );
						dt.Columns.Add( "InitialReferrerID", typeof( System.Int32 ) );
						dt.Columns.Add( "ServerIPVal", typeof( System.Int64 ) );
						dt.Columns.Add( "ServerPort", typeof( System.Int16 ) );
						dt.Columns.Add( "VisitorID", typeof( System.Int32 ) );
						dt.Columns.Add( "FirstCookie", typeof( System.String ) );
						dt.Columns.Add( "SessionBegin", typeof( System.DateTime ) );
						dt.Columns.Add( "SessionEnd", typeof( System.DateTime ) );
						dt.Columns.Add( "Bandwidth", typeof( System.Int64 ) );
						dt.Columns.Add( "isActive", typeof( System.Boolean ) );
						dt.Columns.Add( "processed", typeof( System.Boolean ) );
						dt.Columns.Add( "URIStemPath", typeof( System.String ) );
						dt.Columns.Add( "URIStemQueryItems", typeof( System.String ) );

						lookups = new LogFiles.Smarter.Lookups.LookupSupport( si );
						LogFiles.Smarter.SessionFileReader sfr = new LogFiles.Smarter.SessionFileReader();
						DateTime fff = this.ViewerDateStart.Value;
						while( fff <= this.ViewerDateStop.Value )
						{
							// The reader is reloaded for each day, and AllSessionValues then holds
							// that day's sessions.
							sfr.Load( fff,  si);

							foreach( LogFiles.Smarter.SessionItemRecord s in sfr.AllSessionValues )
							{
								// Joins the path items with commas; for example, items 3, 7 and 12
								// become "3,7,12". The query items below are joined the same way.
								System.Text.StringBuilder sb = new System.Text.StringBuilder();
								foreach( object o in s.URIStemPath )
								{
									if( sb.Length > 0 )
										sb.Append( "," );
									sb.Append( o.ToString() );
								}
								System.Text.StringBuilder sb2 = new System.Text.StringBuilder();
								foreach( object o in s.URIStemQueryItems )
								{
									if( sb2.Length > 0 )
										sb2.Append( "," );
									sb2.Append( o.ToString() );
								}
								// Positional as well: InitialReferrerIndex fills the
								// InitialReferrerID column.
								dt.Rows.Add( new object[] 
												{  
													s.SessionID,
													s.ClientIPID,
													s.HostID,
													s.ServerDNSID,
													s.ClientDNSID,
													s.UserAgentID,
													s.SiteNameID,
													s.ComputerNameID,
													s.InitialReferrerIndex,
													s.ServerIPVal,
													s.ServerPort,
													s.VisitorID,
													s.FirstCookie,
													s.SessionBegin,
													s.SessionEnd,
													s.Bandwidth,
													s.isActive,
													s.processed,
													sb,
													sb2
												} );
							}
							fff = fff.AddDays( 1 );
						}
						break;
					#endregion
					default:
						// Untyped column so that the placeholder string fits.
						dt.Columns.Add( "Result" );
						dt.Rows.Add( new string[] { "No Data" } );
						break;
				}
			}
			catch(Exception ex)
			{
				Utility.Log.Trace( ex );
			}
			return dt;
		}
		/// <summary>
		/// Rebuilds the table from the files on each click.
		/// </summary>
		private void ViewerViewButton_Click(object sender, System.EventArgs e)
		{
			ViewerGrid.DataSource = ViewDT();
		}

		/// <summary>
		/// Same source as View but a second grid, so two selections can be compared side by side.
		/// </summary>
		private void ViewerView2Button_Click(object sender, System.EventArgs e)
		{
			ViewerGrid2.DataSource = ViewDT();
		}

	}
}
