#region Using Directives
using EvbeDex.Web;
using EvbeDex.Web.Controls;
using EvbeDex.Web.HttpHandlers;
using SSWeb.HelperClasses;
using System;
using System.Web;
using System.Web.UI;
#endregion

namespace SSWeb.Admin.Popups
{
	public partial class frmPrintPreview : CustomPage
	{
		#region Methods (4) 
		#region Constructors (1) 

		// OnInit
		protected override void OnInit(EventArgs e)
		{
			CommonCssHandler.RegisterCommonCssFile(this, "Reporting/");
			Load += Page_Load;
			base.OnInit(e);
		}
		#endregion Constructors 

		#region Private Methods (1) 


		/// <summary>
		/// This method is used to reproduce the query again and send them to client side to render report through command from javascript
		/// </summary>
		private void GenerateReport()
		{
			var query = Request.QueryString["query"];
			// The query string is JavaScript-encoded before it is placed inside the quoted script
			// argument.
			var reportRendererScript = String.Format("$(function() {{  GenerateReportItem(\"{0}\"); }});", HttpUtility.JavaScriptStringEncode(query));
			ScriptManager.RegisterStartupScript(this, GetType(), "GenerateReportItem", reportRendererScript, true);
		}

		#endregion Private Methods 

		#region Event Handlers (2) 


		// Page_Load
		protected void Page_Load(object sender, EventArgs e)
		{
			Title = GlobalStrings.PrintPreview;
			// The report is generated only on first load; a postback instead runs the close-window
			// script.
			if (!IsPostBack)
			{
				GenerateReport();
			}
			else
			{
				// Check Browser is Chrome or not. Google chrome does not support self.close when script run within tab. 
				string code = @"if(!($.browser.webkit && !!window.chrome)){window.close();}";
				ScriptManager.RegisterClientScriptBlock(Page, GetType(), "CloseWindow", code, /*addScriptTags:*/ true);
			}
		}
		#endregion Event Handlers 
		#endregion Methods 
	}
}
