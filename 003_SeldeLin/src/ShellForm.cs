/*
 * Shows a window that serves the configured web application while it is open. Loading builds a
 * WebServer from the settings, starts it, and writes into a label filling the window either where
 * it serves or why it does not. Closing the window stops that server.
 */
namespace SeldeLin
{
    using System;
    using System.Drawing;
    using System.Windows.Forms;

    /// <summary>
    /// The /shell window: serves the web application of Settings.json while open.
    /// </summary>
    public class ShellForm : Form
    {
        private WebServer _server;
        private Label statusLabel;

        public ShellForm()
        {
            this.statusLabel = new Label();
            this.statusLabel.Dock = DockStyle.Fill;
            this.Controls.Add(this.statusLabel);
            this.ClientSize = new Size(520, 100);
            this.Text = "RalveLia Web Server";
        }

        protected override void OnLoad(EventArgs e)
        {
            base.OnLoad(e);
            AppSettings settings = new AppSettings();
            settings.Load();
            // Unlike the service, the window makes the server whatever the Enabled setting says.
            _server = new WebServer(settings.Data);
            try
            {
                _server.Start();
                this.statusLabel.Text = "Serving " + settings.Data.ApplicationPath + Environment.NewLine + "at " + _server.Url;
            }
            catch (Exception ex)
            {
                this.statusLabel.Text = "Not serving: " + ex.Message;
            }
        }

        protected override void OnFormClosed(FormClosedEventArgs e)
        {
            // Stop also runs when Start threw, and it only ends the listener and host that Start
            // had already made.
            _server.Stop();
            base.OnFormClosed(e);
        }
    }
}
