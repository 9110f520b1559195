/*
 * A test form hosts two embedded browser controls: a top banner showing fixed HTML, and a lower
 * browser that opens whatever address is typed. Pressing Enter or clicking Go To sends the text
 * box address to the lower browser. Its status text, progress and document-complete events feed
 * back into the status label, the progress panel and the address box. Element clicks from both
 * browsers go to one handler, which shows a message box and closes the form when the clicked
 * element's id is aClose.
 */
namespace RenbeTra {
    using System;
    using System.Drawing;
    using System.Windows.Forms;
    using System.ComponentModel;

    internal class frmWebTest : Form {
        private GroupBox gbWeb;
        private Panel pnlAddress;
        private TextBox txtAddress;
        private Label lblAddress;
        private Button btnGoTo;
        private Panel pnlSpacer;
        private WebBrowser webLabel;
        private WebBrowser webBrowser;
        private Panel pnlStatus;
        private Label lblStatus;
        private Panel pnlProgressBox;
        private Panel pnlProgress;

        private Container components = null;

        public frmWebTest() {
            InitializeComponent();
        }

        protected override void Dispose(bool disposing) {
            if (disposing)
                if (components != null)
                    components.Dispose();
            base.Dispose(disposing);
        }


        private void InitializeComponent() {
            System.Resources.ResourceManager resources = new System.Resources.ResourceManager(typeof(frmWebTest));
            this.webLabel = new WebBrowser();
            this.gbWeb = new GroupBox();
            this.webBrowser = new WebBrowser();
            this.pnlStatus = new Panel();
            this.lblStatus = new Label();
            this.pnlProgressBox = new Panel();
            this.pnlProgress = new Panel();
            this.pnlAddress = new Panel();
            this.txtAddress = new TextBox();
            this.btnGoTo = new Button();
            this.pnlSpacer = new Panel();
            this.lblAddress = new Label();
            this.gbWeb.SuspendLayout();
            this.pnlStatus.SuspendLayout();
            this.pnlProgressBox.SuspendLayout();
            this.pnlAddress.SuspendLayout();
            this.SuspendLayout();

            this.webLabel.BackColor = Color.Black;
            this.webLabel.Dock = DockStyle.Top;
            this.webLabel.HTML = "Label Browser";
            this.webLabel.Location = new Point(0, 0);
            this.webLabel.Name = "webLabel";
            this.webLabel.Size = new Size(436, 76);
            this.webLabel.TabIndex = 0;

            this.gbWeb.Controls.Add(webBrowser);
            this.gbWeb.Controls.Add(pnlStatus);
            this.gbWeb.Controls.Add(pnlAddress);
            this.gbWeb.Dock = DockStyle.Fill;
            this.gbWeb.Location = new Point(0, 76);
            this.gbWeb.Name = "gbWeb";
            this.gbWeb.Size = new Size(436, 316);
            this.gbWeb.TabIndex = 1;
            this.gbWeb.TabStop = false;
            this.gbWeb.Text = "Embeded Browsing";

            this.webBrowser.BackColor = Color.White;
            this.webBrowser.Dock = DockStyle.Fill;
            this.webBrowser.ForeColor = SystemColors.ControlLight;
            this.webBrowser.HTML = "Web Browser";
            this.webBrowser.Location = new Point(3, 36);
            this.webBrowser.Name = "webBrowser";
            this.webBrowser.Size = new Size(430, 257);
            this.webBrowser.TabIndex = 1;
            this.webBrowser.StatusTextChanged += new WebBrowserStatusTextChangedEventHandler(webBrowser_StatusTextChanged);
            this.webBrowser.ProgressChange += new WebBrowserProgressChangeEventHandler(webBrowser_ProgressChange);
            this.webBrowser.DocumentComplete += new WebBrowserDocumentCompleteEventHandler(webBrowser_DocumentComplete);

            this.pnlStatus.BorderStyle = BorderStyle.Fixed3D;
            this.pnlStatus.Controls.Add(lblStatus);
            this.pnlStatus.Controls.Add(pnlProgressBox);
            this.pnlStatus.Dock = DockStyle.Bottom;
            this.pnlStatus.Location = new Point(3, 293);
            this.pnlStatus.Name = "pnlStatus";
            this.pnlStatus.Size = new Size(430, 20);
            this.pnlStatus.TabIndex = 2;

            this.lblStatus.Dock = DockStyle.Fill;
            this.lblStatus.Location = new Point(0, 0);
            this.lblStatus.Name = "lblStatus";
            this.lblStatus.Size = new Size(346, 16);
            this.lblStatus.TabIndex = 0;
            this.lblStatus.Text = "label1";
            this.lblStatus.TextAlign = ContentAlignment.MiddleLeft;

            this.pnlProgressBox.BorderStyle = BorderStyle.Fixed3D;
            this.pnlProgressBox.Controls.Add(pnlProgress);
            this.pnlProgressBox.Dock = DockStyle.Right;
            this.pnlProgressBox.Location = new Point(346, 0);
            this.pnlProgressBox.Name = "pnlProgressBox";
            this.pnlProgressBox.Size = new Size(80, 16);
            this.pnlProgressBox.TabIndex = 1;

            this.pnlProgress.BackColor = Color.LightSkyBlue;
            this.pnlProgress.Dock = DockStyle.Left;
            this.pnlProgress.Location = new Point(0, 0);
            this.pnlProgress.Name = "pnlProgress";
            this.pnlProgress.Size = new Size(32, 12);
            this.pnlProgress.TabIndex = 0;

            this.pnlAddress.Controls.Add(txtAddress);
            this.pnlAddress.Controls.Add(btnGoTo);
            this.pnlAddress.Controls.Add(pnlSpacer);
            this.pnlAddress.Controls.Add(lblAddress);
            this.pnlAddress.Dock = DockStyle.Top;
            this.pnlAddress.Location = new Point(3, 16);
            this.pnlAddress.Name = "pnlAddress";
            this.pnlAddress.Size = new Size(430, 20);
            this.pnlAddress.TabIndex = 0;

            this.txtAddress.Dock = DockStyle.Fill;
            this.txtAddress.Location = new Point(58, 0);
            this.txtAddress.Name = "txtAddress";
            this.txtAddress.Size = new Size(312, 20);
            this.txtAddress.TabIndex = 0;
            this.txtAddress.Text = "about:blank";
            this.txtAddress.KeyDown += new KeyEventHandler(txtAddress_KeyDown);

            this.btnGoTo.Dock = DockStyle.Right;
            this.btnGoTo.Location = new Point(370, 0);
            this.btnGoTo.Name = "btnGoTo";
            this.btnGoTo.Size = new Size(48, 20);
            this.btnGoTo.TabIndex = 2;
            this.btnGoTo.Text = "Go To";
            this.btnGoTo.Click += new EventHandler(btnGoTo_Click);

            this.pnlSpacer.Dock = DockStyle.Right;
            this.pnlSpacer.Location = new Point(418, 0);
            this.pnlSpacer.Name = "pnlSpacer";
            this.pnlSpacer.Size = new Size(12, 20);
            this.pnlSpacer.TabIndex = 3;

            this.lblAddress.Dock = DockStyle.Left;
            this.lblAddress.Location = new Point(0, 0);
            this.lblAddress.Name = "lblAddress";
            this.lblAddress.Size = new Size(58, 20);
            this.lblAddress.TabIndex = 1;
            this.lblAddress.Text = "Address:";
            this.lblAddress.TextAlign = ContentAlignment.MiddleRight;

            this.AutoScaleBaseSize = new Size(5, 13);
            this.ClientSize = new Size(436, 392);
            this.Controls.Add(gbWeb);
            this.Controls.Add(webLabel);
            this.Icon = ((Icon)(resources.GetObject("$this.Icon")));
            this.Name = "frmWebTest";
            this.StartPosition = FormStartPosition.CenterScreen;
            this.Text = "Web Browser Test";
            this.Load += new EventHandler(frmWebTest_Load);
            this.gbWeb.ResumeLayout(false);
            this.pnlStatus.ResumeLayout(false);
            this.pnlProgressBox.ResumeLayout(false);
            this.pnlAddress.ResumeLayout(false);
            this.ResumeLayout(false);
        }

        /// <summary>
        /// Windows Forms and the COM-based browser and mshtml objects need a single-threaded
        /// apartment on the UI thread.
        /// </summary>
        [STAThread]
        static void Main() {
            Application.Run(new frmWebTest());
        }

        private void frmWebTest_Load(object sender, EventArgs e) {
            // Both browsers send element events to the same handler, so the id check there decides
            // alone whether a click closes the form.
            this.webLabel.WebBrowserElementEvent += new WebBrowserElementEventHandler(webLabel_HTMLEvent);
            this.webLabel.HTML = "<table cellpadding=2 cellspacing=0 width='100%' style='font: bold 10pt verdana; color: white; background: purple;'>\r\n\t\t\t                  <tr><td width='100%'>&nbsp;Web Browser/Content in C# Application Example</td></tr></table>\r\n\t\t\t                  <br><center><span style='font: bold 10pt verdana; color: darkgreen;'>Click on this label to catch an event.</span></center>\r\n\t\t\t                  <table cellpadding=0 cellspacing=0 width='100%' style='font: 8pt verdana;'><tr><td width='100%' align='right'><a id='aClose' href=''>Close Window</a>&nbsp;</td></tr></table>";

            // The aClose lookup finds the anchor declared in the HTML set just above.
            this.webBrowser.WebBrowserElementEvent += new WebBrowserElementEventHandler(webLabel_HTMLEvent);
            ((mshtml.DispHTMLDocument)this.webLabel.document).onclick = webLabel;
            ((mshtml.HTMLAnchorElementClass)((mshtml.DispHTMLDocument)this.webLabel.document).all.item("aClose", null)).onclick = webLabel;
            this.txtAddress.Text = "http://www.devhood.com/";
            // The first page is opened by reusing the button handler, so it takes the same path as
            // a user click.
            this.btnGoTo_Click(this, System.EventArgs.Empty);
        }

        private void webLabel_HTMLEvent(object sender, mshtml.IHTMLEventObj e) {
            MessageBox.Show("Event: HTML Object: " + e.srcElement + ", Type: " + e.type + ", ID: " + e.srcElement.id);
            // Any other element id only shows the message box.
            if ("aClose".Equals(e.srcElement.id))
                Close();
        }

        private void btnGoTo_Click(object sender, EventArgs e) {
            this.webBrowser.Navigate(this.txtAddress.Text, false);
        }

        private void txtAddress_KeyDown(object sender, KeyEventArgs e) {
            if (e.KeyCode == Keys.Enter) {
                // Marking the key handled keeps Enter from also getting the text box's default
                // processing.
                e.Handled = true;
                btnGoTo_Click(sender, e);
            }
        }

        private void webBrowser_StatusTextChanged(object sender, string StatusBarText) {
            this.lblStatus.Text = StatusBarText;
        }

        private void webBrowser_DocumentComplete(object sender, string URL) {
            // The address box is overwritten with the URL reported at completion. The click hook
            // is reattached for each completed document, since Load hooks only the banner
            // document.
            this.txtAddress.Text = URL;
            ((mshtml.DispHTMLDocument)this.webBrowser.document).onclick = this.webBrowser;
        }

        private void webBrowser_ProgressChange(object sender, int Progress, int ProgressMax) {
            // The guard skips a zero maximum, which would divide by zero. For example, 50 of 100
            // on a client width of 76 gives a 38-pixel bar, and Math.Max keeps negative progress
            // at zero.
            if (ProgressMax > 0)
                this.pnlProgress.Width = Math.Max(0, this.pnlProgressBox.ClientSize.Width * Progress / ProgressMax);
        }
    }

    /// <summary>
    /// These delegates give the signatures of the browser events this form subscribes to.
    /// </summary>
    public delegate void WebBrowserStatusTextChangedEventHandler(object sender, string StatusBarText);
    public delegate void WebBrowserProgressChangeEventHandler(object sender, int Progress, int ProgressMax);
    public delegate void WebBrowserNavigateComplete2EventHandler(object sender, AxSHDocVw.DWebBrowserEvents2_NavigateComplete2Event e);
    public delegate void WebBrowserBeforeNavigate2EventHandler(object sender, AxSHDocVw.DWebBrowserEvents2_BeforeNavigate2Event e);
    public delegate void WebBrowserNewWindow2EventHandler(object sender, AxSHDocVw.DWebBrowserEvents2_NewWindow2Event e);
    public delegate void WebBrowserDocumentCompleteEventHandler(object sender, string URL);
    public delegate void WebBrowserElementEventHandler(object sender, mshtml.IHTMLEventObj e);
}
