using System;
using System.Diagnostics;
using System.ServiceProcess;
using System.Windows.Forms;

namespace SStatSvc
{
	/// <summary>
	/// Summary description for SSCollect service.
	/// </summary>
	public class SSCollect : System.ServiceProcess.ServiceBase
	{
		public static bool Started = false;
		private System.ComponentModel.Container components;

		public SSCollect()
		{
			// This call is required by the Windows.Forms Designer.
			InitializeComponent();
		}

		/// <summary>
		/// The main entry point for the process
		/// </summary>
		static void Main(string[] args)
		{
			try
			{
				Utility.Log.Trace("==================================================================================",100);
				Utility.Log.Trace("                            MAIN PROGRAM START                                    ",100);
				Utility.Log.Trace("                            Version: " + Utility.Constants.AssemblyVersion.ToString(4),100);
				Utility.Log.Trace("                            Started: " + DateTime.Now.ToString(),100);
				for(int i = 0; i < args.Length; i++)
				{
					Utility.Log.Trace("                            Arg[" + i + "]: " + args[i],100);
				}
				Utility.Log.Trace("==================================================================================",100);
				if(args.Length > 0 && args[0].ToLower() == "/shell")
				{
					Application.Run(new TestForm());
				}
				else
				{
					System.ServiceProcess.ServiceBase[] ServicesToRun = new System.ServiceProcess.ServiceBase[] { new SSCollect() };
					System.ServiceProcess.ServiceBase.Run(ServicesToRun);
				}
			}
			catch(Exception ex)
			{
				Utility.Log.Trace(ex);
				EventLog.WriteEntry("SSCollect",ex.ToString(),EventLogEntryType.Error);
			}
		}

		/// <summary>
		/// Required method for Designer support - do not modify
		/// the contents of this method with the code editor.
		/// </summary>
		private void InitializeComponent()
		{
			components = new System.ComponentModel.Container();
			this.ServiceName = "SSCollect";
		}

		/// <summary>
		/// Clean up any resources being used.
		/// </summary>
		protected override void Dispose( bool disposing )
		{
			if( disposing )
			{
				if(components != null)
				{
					components.Dispose();
				}
			}
			base.Dispose( disposing );
		}
 
		/// <summary>
		/// Set things in motion so your service can do its work.
		/// </summary>
		protected override void OnStart(string[] args)
		{
			Utility.Log.TraceBC("SSCollect.OnStart",-99);
			// Start the service handling task
			try
			{
				Control.ServiceWorker.StartService();
			}
			catch(Exception ex)
			{
				Utility.Log.Trace(ex);
				EventLog.WriteEntry("SSCollect",ex.ToString(),EventLogEntryType.Error);
			}
		}
 
		/// <summary>
		/// Stop this service.
		/// </summary>
		protected override void OnStop()
		{
			Utility.Log.TraceBC("SSCollect.OnStop",-99);
			// Stop the service handling task
			try
			{
				Control.ServiceWorker.StopService();
			}
			catch(Exception ex)
			{
				Utility.Log.Trace(ex);
				EventLog.WriteEntry("SSCollect",ex.ToString(),EventLogEntryType.Error);
			}
		}
	}
}
