/*
 * Shows a titled yes/no dialog that lists name/value pairs and forwards its two buttons' clicks to
 * OnYesClick and OnNoClick subscribers. The item list is kept in session state under a
 * per-instance GUID held in ViewState, so it persists across postbacks without being stored in
 * ViewState itself. GenerateInnerHTML turns that list into table rows unless ManualOverride is
 * set, in which case it returns the stored InnerHTML. Button handlers are wired in
 * InitializeComponent during OnInit, before Load runs.
 */
namespace SSWeb.Skins._controls
{
	using System;
	using System.Web;
	using System.Text;
	using System.Web.UI;
	using System.Web.UI.HtmlControls;
	using System.Web.UI.WebControls;
	using EvbeDex.Web.Controls;
	using EvbeDex.Web;
	using EvbeDex.Common;

	public class YesNoDialog : System.Web.UI.UserControl
	{
		protected System.Web.UI.WebControls.Label lblTitleBarText;

		protected SkinTextImageButton OKImageButton;
		protected IconBarSeparator IconBarSeparator1;
		protected SkinTextImageButton CancelImageButton;
		protected EvbeDex.Web.Controls.GlobalizedLabel Globalizedlabel1;

		private void Page_Load(object sender, System.EventArgs e)
		{
			SetLinks();
			// The guid getter already creates a value when none is stored, so this only replaces a
			// GUID that was explicitly set to an empty string.
			if(guid=="")
				guid = Guid.NewGuid().ToString();
		}

		protected override void OnInit(EventArgs e)
		{
			//
			// CODEGEN: This call is required by the ASP.NET Web Form Designer.
			//
			InitializeComponent();
			base.OnInit(e);
		}

		/// <summary>
		/// Both delegates start with a static no-op handler, so they are never null and can be
		/// invoked without a check; subscribers are combined onto them.
		/// </summary>
		private EventHandler _onYesClick = new EventHandler(YesClick);
		private EventHandler _onNoClick = new EventHandler(NoClick);

		private void InitializeComponent()
		{
			this.OKImageButton.Click += new EventHandler(OKImageButton_Click);
			this.CancelImageButton.Click += new EventHandler(CancelImageButton_Click);

			this.Load += new EventHandler(Page_Load);
		}

		public string SkinImages
		{
			get{return Global.SelectedSkinVPath + "images/";}
		}

		public void SetLinks()
		{
		}

		public string InnerHTML
		{
			get{
				if(ViewState["___InnerHTML"]==null)
					ViewState["___InnerHTML"] = "";
				return (string)ViewState["___InnerHTML"];
			}
			set
			{ViewState["___InnerHTML"] = value;}
		}

		public string TitleBarText
		{
			get{
				return lblTitleBarText.Text;
			}
			set{lblTitleBarText.Text=value;}
		}

		public string guid
		{
			get{
				// This GUID is the session key for Items, so two dialogs get separate lists; if
				// ViewState is lost, a new GUID is made and the list starts empty.
				if(ViewState["_ynd_guid"]==null)
					ViewState["_ynd_guid"] = Guid.NewGuid().ToString();
				object val = ViewState["_ynd_guid"];
				return (val==null?"":(string)val);
			}
			set {ViewState["_ynd_guid"]=value;}
		}

		public ListItemCollection Items
		{
			get
			{
				// Items never returns null: assigning null only causes a fresh empty collection to
				// be created on the next read.
				if(HttpContext.Current.Session[guid]==null)
					HttpContext.Current.Session[guid] = new ListItemCollection();
				return (ListItemCollection) HttpContext.Current.Session[guid];
			}
			set{HttpContext.Current.Session[guid] = value;}
		}

		public string GenerateInnerHTML()
		{
			if(!ManualOverride)
			{
				StringBuilder sb = new StringBuilder();
				foreach(ListItem item in Items)
				{
					// Each item becomes one row, with its Text in the first cell and its Value in
					// bold in the second.
					sb.AppendFormat(@"<tr class=settingscontent><td>{0}</td><td><b>{1}</b></td></tr>
",item.Text,item.Value);
				}
				return sb.ToString();
			}
			else
				return InnerHTML;
		}

				
				
		
		public bool ManualOverride
		{
			get{
				object val = ViewState["___ManualOverride"];
				// An unset value or DBNull reads as false.
				return (val==DBNull.Value || val==null)?false:(bool)val;
			}
			set
			{ViewState["___ManualOverride"] = value;}
		}
		
		public int Columns
		{
			get{
				object val = ViewState["___Columns"];
				// Defaults to 2 when unset.
				return (val==null)?2:(int)val;
			}
			set
			{ViewState["___Columns"] = value;}
		}
		
		public bool UseManualCancel
		{
			get{
				object val = ViewState["__UseManualCancel"];
				return (val==DBNull.Value || val==null)?false:(bool)val;
			}
			set
			{ViewState["__UseManualCancel"] = value;}
		}
		
		// this function is the default for yes button events
		protected static void YesClick(object sender, EventArgs e)
		{
		}

		// event for yes button clicks
		public event EventHandler OnYesClick
		{
			add{_onYesClick += value;}
			remove{_onYesClick -= value;}
		}
		
		// this function is the default for no button events
		protected static void NoClick(object sender, EventArgs e)
		{
		}

		// event for no button clicks
		public event EventHandler OnNoClick
		{
			add{_onNoClick += value;}
			remove{_onNoClick -= value;}
		}

		private void OKImageButton_Click(object sender, System.EventArgs e)
		{
			// Invokes the no-op default plus any subscribers, passing this dialog rather than the
			// inner button as sender.
			_onYesClick(this,System.EventArgs.Empty);
		}

		private void CancelImageButton_Click(object sender, System.EventArgs e)
		{
			_onNoClick(this,System.EventArgs.Empty);
		}

	}
}
