/*
 * Wraps the ActiveX web browser control in a UserControl and exposes the loaded document's body as
 * plain properties. Text, HTML and ScrollBars read and write the body's innerText, innerHTML and
 * scroll attribute, and every one of them goes through document.body. The constructor therefore
 * loads about:blank and pumps Windows messages until a body exists before touching it. Navigate
 * can block in the same way. The ActiveX events are re-raised as this control's own events, with
 * the wrapper as the sender.
 */
using System;
using System.ComponentModel;
using System.Runtime.InteropServices;
using System.Windows.Forms;

namespace RenbeTra
{
	public class WebBrowser : System.Windows.Forms.UserControl
	{
		private AxSHDocVw.AxWebBrowser webMain;
		private System.Windows.Forms.Panel pnlWeb;

		/// <summary>
		/// Styles the blank page to look like a normal form. It also turns off the HTML border, so
		/// any border comes from the WinForms panel instead.
		/// </summary>
		public WebBrowser()
		{
			// This call is required by the Windows.Forms Designer.
			InitializeComponent();

			// Loop until the web browser has finished initializing
			Navigate("about:blank");
			while (body==null) Application.DoEvents();

			// Clear the HTML and Text
			this.Text = "";
			// Clearing innerHTML after innerText makes sure no markup from the blank page is left
			// behind.
			this.HTML = "";

			// Make it "IE-like" format
			body.style.font = "8.25pt Microsoft Sans Serif, 10pt Verdana";
			body.style.margin = "0";
			body.style.borderStyle = "none";	// Use WinForms instead
			// None writes "no" to body.scroll, so the page shows no scroll bars by default.
			this.ScrollBars = ieScrollBars.None;

			// Wire up the events
			webMain.StatusTextChange			+= new AxSHDocVw.DWebBrowserEvents2_StatusTextChangeEventHandler(webMain_StatusTextChanged);
			// Each handler does nothing when no subscriber is attached. Otherwise it forwards the
			// event with this wrapper as the sender.
			webMain.DocumentComplete			+= new AxSHDocVw.DWebBrowserEvents2_DocumentCompleteEventHandler(webMain_DocumentComplete);
			webMain.ProgressChange				+= new AxSHDocVw.DWebBrowserEvents2_ProgressChangeEventHandler(webMain_ProgressChange);
			webMain.BeforeNavigate2				+= new AxSHDocVw.DWebBrowserEvents2_BeforeNavigate2EventHandler(webMain_BeforeNavigate);
			webMain.NavigateComplete2			+= new AxSHDocVw.DWebBrowserEvents2_NavigateComplete2EventHandler(webMain_NavigateComplete);
			webMain.NewWindow2					+= new AxSHDocVw.DWebBrowserEvents2_NewWindow2EventHandler(webMain_NewWindow);

		}


		/// <summary>
		/// Clean up any resources being used.
		/// </summary>
		protected override void Dispose( bool disposing )
		{
			if( disposing ) { if(components != null) {components.Dispose();} }
			base.Dispose( disposing );
		}

		#region Component Designer generated code
		private System.ComponentModel.Container components = null;
		/// <summary> 
		/// Required method for Designer support - do not modify 
		/// the contents of this method with the code editor.
		/// </summary>
		private void InitializeComponent() {
			System.Resources.ResourceManager resources = new System.Resources.ResourceManager(typeof(WebBrowser));
			this.webMain = new AxSHDocVw.AxWebBrowser();
			this.pnlWeb = new System.Windows.Forms.Panel();
			((System.ComponentModel.ISupportInitialize)(this.webMain)).BeginInit();
			this.pnlWeb.SuspendLayout();
			this.SuspendLayout();
			// 
			// webMain
			// 
			this.webMain.BackColor = System.Drawing.Color.Black;
			this.webMain.ContainingControl = this;
			this.webMain.Dock = System.Windows.Forms.DockStyle.Fill;
			this.webMain.Enabled = true;
			this.webMain.Location = new System.Drawing.Point(0, 0);
			this.webMain.OcxState = ((System.Windows.Forms.AxHost.State)(resources.GetObject("webMain.OcxState")));
			this.webMain.Size = new System.Drawing.Size(150, 150);
			this.webMain.TabIndex = 0;
			// 
			// pnlWeb
			// 
			this.pnlWeb.BackColor = System.Drawing.Color.Black;
			this.pnlWeb.Controls.Add(this.webMain);
			this.pnlWeb.Dock = System.Windows.Forms.DockStyle.Fill;
			this.pnlWeb.Location = new System.Drawing.Point(0, 0);
			this.pnlWeb.Name = "pnlWeb";
			this.pnlWeb.Size = new System.Drawing.Size(150, 150);
			this.pnlWeb.TabIndex = 1;
			// 
			// WebBrowser
			// 
			this.BackColor = System.Drawing.Color.Black;
			this.Controls.Add(this.pnlWeb);
			this.Name = "WebBrowser";
			((System.ComponentModel.ISupportInitialize)(this.webMain)).EndInit();
			this.pnlWeb.ResumeLayout(false);
			this.ResumeLayout(false);
		}
		#endregion

		#region ieScrollBars enum

		/// <summary>
		/// This enum maps to Internet Explorer's BODY.scroll Property
		/// </summary>
		public enum ieScrollBars
		{
			None=0,
			Always=1,
			Auto=2
		}
		#endregion

		#region properties which map to Internet Explorer's DOM

		[Description("Internet Explorer's BODY.Scroll Property")]
		[DefaultValue(ieScrollBars.None)]
		public ieScrollBars ScrollBars
		{
			get
			{
				// Only "yes" and "auto" are recognised. Any other value, including "no" or an
				// empty attribute, is reported as None.
				if (body.scroll.Equals("yes")) return ieScrollBars.Always;
				if (body.scroll.Equals("auto")) return ieScrollBars.Auto;
				return ieScrollBars.None;
			}
			set
			{
				// An enum value outside the three listed leaves body.scroll unchanged.
				if (value==ieScrollBars.Auto) body.scroll="auto";
				if (value==ieScrollBars.None) body.scroll="no";
				if (value==ieScrollBars.Always) body.scroll="yes";
			}
		}

		[DefaultValue(System.Windows.Forms.BorderStyle.None)]
		[Browsable(false)]
		public mshtml.HTMLDocument document
		{get{return (mshtml.HTMLDocument)webMain.Document;}}

		[Browsable(false)]
		public mshtml.HTMLBody body
		{get{return (mshtml.HTMLBody)document.body;}}

		[Description("Internet Explorer's BODY.innerText Property")]
		[DefaultValue("")]
		[Browsable(true)]
		public override string Text
		{
			// This overrides Control.Text, so it reads and writes the page body's text rather than
			// a caption. Setting it shows markup as literal text.
			get{return body.innerText;}
			set{body.innerText = value;}
		}

		[Description("Internet Explorer's BODY.innerHTML Property")]
		[DefaultValue("")]
		public string HTML
		{
			// Setting this replaces the whole body's markup. The dialog's auto-size code relies on
			// this to wrap and then restore the message.
			get{return body.innerHTML;}
			set{body.innerHTML = value;}
		}

		#endregion

		[Browsable(false)]
		public bool Busy
		{
			get{return webMain.Busy;}
		}

		/// <summary>
		/// DispId(0) makes this the member that is called when the object is invoked through
		/// IDispatch with dispatch id zero. It then raises WebBrowserElementEvent with the window's
		/// current DHTML event object.
		/// </summary>
		[DispId(0)]
		public void DefaultMethod()
		{if (WebBrowserElementEvent!=null) WebBrowserElementEvent(this, document.parentWindow.@event);}

		public void Navigate(string url)
		{Navigate(url,true);}

		/// <summary>
		/// When wait is true, the method first navigates to null and loops until the document is
		/// gone. It then navigates to the URL and loops until both a document and its body exist,
		/// so callers can use body as soon as the method returns. When wait is false, it only
		/// starts the navigation.
		/// </summary>
		public void Navigate(string url, bool wait)
		{
			object missing = System.Reflection.Missing.Value;
			if (wait)
				webMain.Navigate(null, ref missing, ref missing, ref missing, ref missing);
			if (wait)
				while (document!=null) Application.DoEvents();
			webMain.Navigate(url, ref missing, ref missing, ref missing, ref missing);
			if (wait)
				while (document==null || document.body==null) Application.DoEvents();
		}

		/// <summary>
		/// GoHome, GoBack, GoForward and Refresh2 swallow every exception. For example, GoBack with
		/// no history simply does nothing for the caller.
		/// </summary>
		public void GoHome()
		{try{webMain.GoHome();} catch{}}

		public void GoBack()
		{try{webMain.GoBack();} catch{}}

		public void GoForward()
		{try{webMain.GoForward();} catch{}}

		/// <summary>
		/// The refresh level is boxed as an object because the ActiveX method takes it by
		/// reference.
		/// </summary>
		public void Refresh2(object iType)
		{try{webMain.Refresh2(ref iType);} catch{}}

		/// <summary>
		/// used to handle DHTML Events
		/// </summary>
		public event WebBrowserElementEventHandler WebBrowserElementEvent;

		private void webMain_StatusTextChanged(object sender, AxSHDocVw.DWebBrowserEvents2_StatusTextChangeEvent e)
		{if (StatusTextChanged!=null) StatusTextChanged(this, e.text);}

		public event WebBrowserStatusTextChangedEventHandler StatusTextChanged;

		/// <summary>
		/// The URL reported by the control is converted to a string before it is passed on.
		/// </summary>
		private void webMain_DocumentComplete(object sender, AxSHDocVw.DWebBrowserEvents2_DocumentCompleteEvent e)
		{if (DocumentComplete!=null) DocumentComplete(this, e.uRL.ToString());}

		public event WebBrowserDocumentCompleteEventHandler DocumentComplete;

		/// <summary>
		/// Passes the raw progress and maximum values from the control without scaling them.
		/// </summary>
		private void webMain_ProgressChange(object sender, AxSHDocVw.DWebBrowserEvents2_ProgressChangeEvent e)
		{if (ProgressChange!=null) ProgressChange(this, e.progress, e.progressMax);}

		public event WebBrowserProgressChangeEventHandler ProgressChange;

		/// <summary>
		/// The BeforeNavigate, NavigateComplete and NewWindow events pass the original ActiveX
		/// event arguments through. Subscribers can therefore use whatever those arguments expose.
		/// </summary>
		private void webMain_BeforeNavigate(object sender, AxSHDocVw.DWebBrowserEvents2_BeforeNavigate2Event e)
		{if (BeforeNavigate!=null) BeforeNavigate(this, e);}

		public event WebBrowserBeforeNavigate2EventHandler BeforeNavigate;

		private void webMain_NavigateComplete(object sender, AxSHDocVw.DWebBrowserEvents2_NavigateComplete2Event e)
		{if (NavigateComplete!=null) NavigateComplete(this, e);}

		public event WebBrowserNavigateComplete2EventHandler NavigateComplete;

		private void webMain_NewWindow(object sender, AxSHDocVw.DWebBrowserEvents2_NewWindow2Event e)
		{if (NewWindow!=null) NewWindow(this, e);}

		public event WebBrowserNewWindow2EventHandler NewWindow;

	}
}
