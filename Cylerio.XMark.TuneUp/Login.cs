/*
 * The connect dialog is built on the shared Dialog base, which supplies the OK and Cancel buttons;
 * this class only places them. The caller reads the public system box, which offers this machine's
 * host name, and the masked password box.
 */
using System;
using System.Drawing;
using System.Windows.Forms;

namespace Cylerio.XMark.TuneUp
{
	/// <summary>
	/// Asks for the system to tune up: its address (this machine's name offered) and the XMark
	/// Services password.
	/// </summary>
	internal class Login : Cylerio.NETXP.Utility.Dialog
	{
		private System.Windows.Forms.Label label1;
		private System.Windows.Forms.Label label2;
		public Cylerio.NETXP.Controls.AutoTextBox autoTextBox1;
		public System.Windows.Forms.TextBox textBox2;

		public Login()
		{
			InitializeComponent();
			autoTextBox1.Items.Add(System.Net.Dns.GetHostName());
		}

		#region " Windows Form Designer generated code "
		private void InitializeComponent()
		{
			this.label1 = new System.Windows.Forms.Label();
			this.label2 = new System.Windows.Forms.Label();
			this.autoTextBox1 = new Cylerio.NETXP.Controls.AutoTextBox();
			this.textBox2 = new System.Windows.Forms.TextBox();
			this.SuspendLayout();
			// 
			// OKBtn
			// 
			this.OKBtn.Location = new System.Drawing.Point(120, 80);
			this.OKBtn.TabIndex = 4;
			// 
			// CancelBtn
			// 
			this.CancelBtn.Location = new System.Drawing.Point(208, 80);
			this.CancelBtn.TabIndex = 5;
			// 
			// label1
			// 
			this.label1.FlatStyle = System.Windows.Forms.FlatStyle.System;
			this.label1.Location = new System.Drawing.Point(8, 11);
			this.label1.Name = "label1";
			this.label1.Size = new System.Drawing.Size(96, 16);
			this.label1.TabIndex = 0;
			this.label1.Text = "&System:";
			// 
			// autoTextBox1
			// 
			this.autoTextBox1.Location = new System.Drawing.Point(104, 8);
			this.autoTextBox1.Name = "autoTextBox1";
			this.autoTextBox1.Size = new System.Drawing.Size(184, 21);
			this.autoTextBox1.TabIndex = 1;
			// 
			// label2
			// 
			this.label2.FlatStyle = System.Windows.Forms.FlatStyle.System;
			this.label2.Location = new System.Drawing.Point(8, 43);
			this.label2.Name = "label2";
			this.label2.Size = new System.Drawing.Size(96, 16);
			this.label2.TabIndex = 2;
			this.label2.Text = "&Password:";
			// 
			// textBox2
			// 
			this.textBox2.Location = new System.Drawing.Point(104, 40);
			this.textBox2.Name = "textBox2";
			this.textBox2.PasswordChar = '*';
			this.textBox2.Size = new System.Drawing.Size(184, 20);
			this.textBox2.TabIndex = 3;
			// 
			// Login
			// 
			this.ClientSize = new System.Drawing.Size(296, 112);
			this.Controls.Add(this.label1);
			this.Controls.Add(this.autoTextBox1);
			this.Controls.Add(this.label2);
			this.Controls.Add(this.textBox2);
			this.Name = "Login";
			this.Text = "Connect To";
			this.ResumeLayout(false);
		}
		#endregion
	}
}
