using System;
using System.Collections;
using System.Windows.Forms;
using Cylerio.NETXP.Utility;
using Cylerio.XMark.Services;

namespace Cylerio.XMark.Bmark
{
	/// <summary>
	/// Configures a system of the Systems page: its address, its XMark Services password and the
	/// tests of its server to run.
	/// </summary>
	internal class SystemConfig : Dialog
	{
		private System.Windows.Forms.Label label1;
		private System.Windows.Forms.TextBox txtAddress;
		private System.Windows.Forms.Label label2;
		private System.Windows.Forms.TextBox txtPassword;
		private System.Windows.Forms.Label label3;
		private System.Windows.Forms.Button btnList;
		private System.Windows.Forms.CheckedListBox lstTests;
		private string password;

		public SystemConfig()
		{
			InitializeComponent();
		}

		#region Windows Form Designer generated code
		private void InitializeComponent()
		{
			this.label1 = new System.Windows.Forms.Label();
			this.txtAddress = new System.Windows.Forms.TextBox();
			this.label2 = new System.Windows.Forms.Label();
			this.txtPassword = new System.Windows.Forms.TextBox();
			this.label3 = new System.Windows.Forms.Label();
			this.btnList = new System.Windows.Forms.Button();
			this.lstTests = new System.Windows.Forms.CheckedListBox();
			this.SuspendLayout();
			this.label1.Bounds = new System.Drawing.Rectangle(8, 11, 88, 16);
			this.label1.Text = "&Address:";
			this.txtAddress.Bounds = new System.Drawing.Rectangle(96, 8, 256, 20);
			this.txtAddress.Name = "txtAddress";
			this.label2.Bounds = new System.Drawing.Rectangle(8, 39, 88, 16);
			this.label2.Text = "&Password:";
			this.txtPassword.Bounds = new System.Drawing.Rectangle(96, 36, 256, 20);
			this.txtPassword.Name = "txtPassword";
			this.txtPassword.PasswordChar = '*';
			this.label3.Bounds = new System.Drawing.Rectangle(8, 72, 256, 16);
			this.label3.Text = "&Tests to run:";
			this.btnList.Bounds = new System.Drawing.Rectangle(272, 64, 80, 23);
			this.btnList.Name = "btnList";
			this.btnList.Text = "&List Tests";
			this.btnList.Click += new System.EventHandler(this.btnList_Click);
			this.lstTests.Bounds = new System.Drawing.Rectangle(8, 92, 344, 108);
			this.lstTests.CheckOnClick = true;
			this.lstTests.Name = "lstTests";
			this.Controls.AddRange(new System.Windows.Forms.Control[] { this.label1, this.txtAddress, this.label2, this.txtPassword, this.label3, this.btnList, this.lstTests });
			this.Name = "SystemConfig";
			this.Text = "Configure System";
			this.ResumeLayout(false);
		}
		#endregion

		/// <summary>
		/// The system as it is: its address, its encoded password, its server's tests as last
		/// listed (null when not yet) and the selected ones. An empty password box keeps the
		/// password.
		/// </summary>
		public void Init(string address, string password, string[] tests, ArrayList selected)
		{
			txtAddress.Text = address;
			this.password = password;
			Fill(tests == null ? new string[0] : tests, selected);
		}

		private void Fill(string[] tests, ArrayList selected)
		{
			lstTests.Items.Clear();
			foreach (string path in selected)
				lstTests.Items.Add(path, true);
			foreach (string path in tests)
				if (!selected.Contains(path))
					lstTests.Items.Add(path, false);
		}

		public string Address
		{
			get{return txtAddress.Text.Trim();}
		}

		/// <summary>
		/// The password as the service's address takes it.
		/// </summary>
		public string Password
		{
			get{return txtPassword.Text.Length > 0 ? Service.AlphaEncode(txtPassword.Text) : password;}
		}

		public string[] Tests
		{
			get
			{
				string[] paths = new string[lstTests.CheckedItems.Count];
				lstTests.CheckedItems.CopyTo(paths, 0);
				return paths;
			}
		}

		/// <summary>
		/// Lists the tests of the server at the address; the checked ones stay checked.
		/// </summary>
		private void btnList_Click(object sender, System.EventArgs e)
		{
			Cursor = Cursors.WaitCursor;
			try
			{
				Fill(Systems.LoadTests(Address, Password), new ArrayList(Tests));
			}
			catch (Exception ex)
			{
				Msg.Notify(this, Application.ProductName, "Could not list the tests of " + Address + ": " + ex.Message + Environment.NewLine + "Make sure the XMark service is started on that system and that you typed the correct XMark Services password.");
			}
			Cursor = Cursors.Default;
		}
	}
}
