/*
 * Dialog form behind InputBox, with a WebBrowser message area above a text box and OK and Cancel
 * buttons. The constructor loads the HTML and default text, then either applies the caller's size
 * or measures the message with AutoSize. The Resize handler lays out every control from a single
 * margin. Closing the form any way other than OK empties the text box, so DialogText returns ""
 * for a cancel.
 */
using System;
using System.Windows.Forms;

namespace RenbeTra
{
	internal class frmInputBox : System.Windows.Forms.Form
	{
		#region Form Designer Generated Code
		private System.Windows.Forms.Button btnCancel;
		private System.Windows.Forms.Button btnOkay;
		private System.Windows.Forms.TextBox txtMain;
		private WebBrowser webMain;

		/// <summary>
		/// Required designer variable.
		/// </summary>
		private System.ComponentModel.Container components = null;

		public frmInputBox(string HTMLMessage, string Default, string Title, System.Drawing.Point location, System.Drawing.Size size)
		{
			//
			// Required for Windows Form Designer support
			//
			InitializeComponent();

			// Set values
			webMain.HTML = HTMLMessage;
			txtMain.Text = Default;
			this.Text = Title;
			// Point.Empty is (0,0), so an explicit (0,0) location is treated as "none" and the
			// form stays centred on screen.
			if (location!=System.Drawing.Point.Empty) {this.StartPosition = FormStartPosition.Manual; this.Location = location;}
			if (size!=System.Drawing.Size.Empty) this.Size = size;
			else AutoSize();
		}

		/// <summary>
		/// Clean up any resources being used.
		/// </summary>
		protected override void Dispose( bool disposing ) {
			if( disposing ) { if(components != null) components.Dispose(); }
			base.Dispose( disposing );
		}

		/// <summary>
		/// Required method for Designer support - do not modify
		/// the contents of this method with the code editor.
		/// </summary>
		private void InitializeComponent() {
			this.btnCancel = new System.Windows.Forms.Button();
			this.btnOkay = new System.Windows.Forms.Button();
			this.txtMain = new System.Windows.Forms.TextBox();
			this.webMain = new WebBrowser();
			this.SuspendLayout();
			// 
			// btnCancel
			// 
			this.btnCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel;
			this.btnCancel.Location = new System.Drawing.Point(150, 186);
			this.btnCancel.Name = "btnCancel";
			this.btnCancel.Size = new System.Drawing.Size(70, 24);
			this.btnCancel.TabIndex = 2;
			this.btnCancel.Text = "Cancel";
			this.btnCancel.Click += new System.EventHandler(this.btnCancel_Click);
			// 
			// btnOkay
			// 
			this.btnOkay.Location = new System.Drawing.Point(76, 186);
			this.btnOkay.Name = "btnOkay";
			this.btnOkay.Size = new System.Drawing.Size(70, 24);
			this.btnOkay.TabIndex = 1;
			this.btnOkay.Text = "OK";
			this.btnOkay.Click += new System.EventHandler(this.btnOkay_Click);
			// 
			// txtMain
			// 
			this.txtMain.Location = new System.Drawing.Point(6, 160);
			this.txtMain.Name = "txtMain";
			this.txtMain.Size = new System.Drawing.Size(214, 20);
			this.txtMain.TabIndex = 0;
			this.txtMain.Text = "Input Here";
			// 
			// webMain
			// 
			this.webMain.HTML = "HTML Based Message Goes Here";
			this.webMain.ImeMode = System.Windows.Forms.ImeMode.On;
			this.webMain.Location = new System.Drawing.Point(8, 8);
			this.webMain.Name = "webMain";
			this.webMain.Size = new System.Drawing.Size(210, 142);
			this.webMain.TabIndex = 5;
			// 
			// frmInputBox
			// 
			this.AcceptButton = this.btnOkay;
			this.AutoScaleBaseSize = new System.Drawing.Size(5, 13);
			this.CancelButton = this.btnCancel;
			this.ClientSize = new System.Drawing.Size(226, 216);
			this.Controls.AddRange(new System.Windows.Forms.Control[] {
																		  this.txtMain,
																		  this.btnOkay,
																		  this.btnCancel,
																		  this.webMain});
			this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog;
			this.MaximizeBox = false;
			this.MinimizeBox = false;
			this.Name = "frmInputBox";
			this.ShowInTaskbar = false;
			this.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen;
			this.Text = "Jane\'s InputBox";
			this.Resize += new System.EventHandler(this.frmInputBox_Resize);
			this.Closing += new System.ComponentModel.CancelEventHandler(this.frmInputBox_Closing);
			this.Load += new System.EventHandler(this.frmInputBox_Load);
			this.ResumeLayout(false);

		}
		#endregion


		/// <summary>
		/// Measures the rendered message by wrapping it in a borderless table inside a 2000x2000
		/// browser and reading the table's client size. It then restores the original HTML. The
		/// size is clamped to at least 180x80 and at most the screen's working area minus 100 on
		/// each axis. For example, a measured width of 120 becomes 180, and on a 1280-wide working
		/// area a width of 1500 becomes 1180.
		/// </summary>
		private void AutoSize()
		{

			// baseWidth and baseHeight hold everything around the browser (borders, text box,
			// buttons), and they are added back at the end.
			int baseWidth = this.Width - webMain.Width;
			int baseHeight = this.Height - webMain.Height;
			webMain.Width = 2000;
			webMain.Height = 2000;
			string HTML = webMain.HTML;
			webMain.HTML = "<table id='tblInputBoxAutoSize' cellpadding=0 cellspacing=0><tr><td>" + HTML + "</td></tr></table>";

			mshtml.HTMLTable measureTable = (mshtml.HTMLTable)webMain.document.all.item("tblInputBoxAutoSize",null);
			// Copies the body font so the table measures text the same way the message will be
			// drawn.
			measureTable.style.font = webMain.body.style.font;

			int DialogWidth = measureTable.clientWidth;
			int DialogHeight = measureTable.clientHeight;
			Console.WriteLine(DialogWidth.ToString() + "x" + DialogHeight.ToString());
			webMain.HTML = HTML;

			if (DialogWidth<180) DialogWidth=180;
			if (DialogHeight<80)  DialogHeight=80;

			if (DialogWidth>Screen.GetWorkingArea(this).Width-100) DialogWidth=Screen.GetWorkingArea(this).Width-100;
			if (DialogHeight>Screen.GetWorkingArea(this).Height-100) DialogHeight=Screen.GetWorkingArea(this).Height-100;

			this.Size = new System.Drawing.Size(DialogWidth+baseWidth, DialogHeight+baseHeight);
			Console.WriteLine(webMain.Size.ToString() + ", " + this.Size.ToString());
			// Called directly so the controls are laid out again for the new size.
			frmInputBox_Resize(this, System.EventArgs.Empty);

		}


		private void btnCancel_Click(object sender, System.EventArgs e)
		{
			// Clearing the text here is what makes DialogText empty after a cancel.
			txtMain.Text = "";
			this.DialogResult = DialogResult.Cancel;
		}

		private void btnOkay_Click(object sender, System.EventArgs e)
		{
			this.DialogResult = DialogResult.OK;
		}

		/// <summary>
		/// Uses the text box's left offset as the single margin n. With n=6 and a client width of
		/// 226, Cancel's left edge is 226-70-6=150 and OK's is 150-70-6=74. The browser takes
		/// whatever height remains above the text box.
		/// </summary>
		private void frmInputBox_Resize(object sender, System.EventArgs e)
		{
			int n = txtMain.Left;

			webMain.Left = n;
			webMain.Width = this.ClientSize.Width - webMain.Left - n;

			btnCancel.Top = this.ClientSize.Height - btnCancel.Height - n;
			btnCancel.Left = this.ClientSize.Width - btnCancel.Width - n;

			btnOkay.Top = btnCancel.Top;
			btnOkay.Left = btnCancel.Left - btnOkay.Width - n;

			txtMain.Width = this.ClientSize.Width - txtMain.Left - n;
			txtMain.Top = btnCancel.Top - txtMain.Height - n;

			webMain.Height = txtMain.Top - webMain.Top - n;
		}

		private void frmInputBox_Load(object sender, System.EventArgs e)
		{
			frmInputBox_Resize(sender, e);
			// Selecting the default text means typing replaces it rather than appending to it.
			txtMain.SelectAll();
		}

		private void frmInputBox_Closing(object sender, System.ComponentModel.CancelEventArgs e)
		{
			// Covers the title-bar close button and any other close without OK by running the same
			// clearing step as Cancel.
			if (this.DialogResult != DialogResult.OK) this.btnCancel_Click(sender, System.EventArgs.Empty);
		}

		public string DialogText
		{
			get {return this.txtMain.Text;}
		}


	}
}
