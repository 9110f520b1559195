/*
 * The preset dialog is built on the shared Dialog base. The caller reads the public name box and
 * the multiline description box, in which Enter adds a line.
 */
using System;
using System.Drawing;
using System.Windows.Forms;

namespace Cylerio.XMark.TuneUp
{
	/// <summary>
	/// Asks for the name and description of a new preset.
	/// </summary>
	internal class Preset : Cylerio.NETXP.Utility.Dialog
	{
		private System.Windows.Forms.Label label1;
		private System.Windows.Forms.Label label2;
		public System.Windows.Forms.TextBox textBox1;
		public System.Windows.Forms.TextBox textBox2;

		public Preset()
		{
			InitializeComponent();
		}

		#region " Windows Form Designer generated code "
		private void InitializeComponent()
		{
			this.label1 = new System.Windows.Forms.Label();
			this.label2 = new System.Windows.Forms.Label();
			this.textBox1 = new System.Windows.Forms.TextBox();
			this.textBox2 = new System.Windows.Forms.TextBox();
			this.SuspendLayout();
			// 
			// OKBtn
			// 
			this.OKBtn.Location = new System.Drawing.Point(120, 144);
			this.OKBtn.TabIndex = 4;
			// 
			// CancelBtn
			// 
			this.CancelBtn.Location = new System.Drawing.Point(208, 144);
			this.CancelBtn.TabIndex = 5;
			// 
			// label1
			// 
			this.label1.FlatStyle = System.Windows.Forms.FlatStyle.System;
			this.label1.Location = new System.Drawing.Point(8, 11);
			this.label1.Name = "label1";
			this.label1.Size = new System.Drawing.Size(80, 16);
			this.label1.TabIndex = 0;
			this.label1.Text = "&Name:";
			// 
			// textBox1
			// 
			this.textBox1.Location = new System.Drawing.Point(88, 8);
			this.textBox1.Name = "textBox1";
			this.textBox1.Size = new System.Drawing.Size(200, 20);
			this.textBox1.TabIndex = 1;
			// 
			// label2
			// 
			this.label2.FlatStyle = System.Windows.Forms.FlatStyle.System;
			this.label2.Location = new System.Drawing.Point(8, 43);
			this.label2.Name = "label2";
			this.label2.Size = new System.Drawing.Size(80, 16);
			this.label2.TabIndex = 2;
			this.label2.Text = "&Description:";
			// 
			// textBox2
			// 
			this.textBox2.AcceptsReturn = true;
			this.textBox2.Location = new System.Drawing.Point(88, 40);
			this.textBox2.Multiline = true;
			this.textBox2.Name = "textBox2";
			this.textBox2.Size = new System.Drawing.Size(200, 88);
			this.textBox2.TabIndex = 3;
			// 
			// Preset
			// 
			this.ClientSize = new System.Drawing.Size(296, 176);
			this.Controls.Add(this.label1);
			this.Controls.Add(this.textBox1);
			this.Controls.Add(this.label2);
			this.Controls.Add(this.textBox2);
			this.Name = "Preset";
			this.Text = "Save As Preset";
			this.ResumeLayout(false);
		}
		#endregion
	}
}
