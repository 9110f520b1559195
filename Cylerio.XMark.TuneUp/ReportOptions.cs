/*
 * The report-format dialog is built on the shared Dialog base. Only radioButton1 is public, and it
 * starts checked, so its Checked value alone tells XML from text.
 */
using System;
using System.Drawing;
using System.Windows.Forms;

namespace Cylerio.XMark.TuneUp
{
	/// <summary>
	/// Asks for the report's format: XML (shown through its stylesheet) or plain text.
	/// </summary>
	internal class ReportOptions : Cylerio.NETXP.Utility.Dialog
	{
		public System.Windows.Forms.RadioButton radioButton1;
		private System.Windows.Forms.RadioButton radioButton2;

		public ReportOptions()
		{
			InitializeComponent();
		}

		#region " Windows Form Designer generated code "
		private void InitializeComponent()
		{
			this.radioButton1 = new System.Windows.Forms.RadioButton();
			this.radioButton2 = new System.Windows.Forms.RadioButton();
			this.SuspendLayout();
			// 
			// OKBtn
			// 
			this.OKBtn.Location = new System.Drawing.Point(120, 72);
			this.OKBtn.TabIndex = 2;
			// 
			// CancelBtn
			// 
			this.CancelBtn.Location = new System.Drawing.Point(208, 72);
			this.CancelBtn.TabIndex = 3;
			// 
			// radioButton1
			// 
			this.radioButton1.Checked = true;
			this.radioButton1.FlatStyle = System.Windows.Forms.FlatStyle.System;
			this.radioButton1.Location = new System.Drawing.Point(8, 8);
			this.radioButton1.Name = "radioButton1";
			this.radioButton1.Size = new System.Drawing.Size(280, 24);
			this.radioButton1.TabIndex = 0;
			this.radioButton1.TabStop = true;
			this.radioButton1.Text = "&XML report (viewed in the browser)";
			// 
			// radioButton2
			// 
			this.radioButton2.FlatStyle = System.Windows.Forms.FlatStyle.System;
			this.radioButton2.Location = new System.Drawing.Point(8, 36);
			this.radioButton2.Name = "radioButton2";
			this.radioButton2.Size = new System.Drawing.Size(280, 24);
			this.radioButton2.TabIndex = 1;
			this.radioButton2.Text = "&Text report";
			// 
			// ReportOptions
			// 
			this.ClientSize = new System.Drawing.Size(296, 104);
			this.Controls.Add(this.radioButton1);
			this.Controls.Add(this.radioButton2);
			this.Name = "ReportOptions";
			this.Text = "Generate Report";
			this.ResumeLayout(false);
		}
		#endregion
	}
}
