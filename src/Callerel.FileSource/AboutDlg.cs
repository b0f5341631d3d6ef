/*
 * Shows a fixed-size About box with the module's name, version, description and icon. The caller
 * passes the version to SetData before showing the form, and the Load handler writes it into the
 * version label. The icon is read from a GIF embedded in the assembly. Close serves as both accept
 * and cancel button, so Enter and Escape both dismiss the box.
 */
using System;
using System.Drawing;
using System.Windows.Forms;

namespace Callerel.FileSource
{
	/// <summary>
	/// The module's About box.
	/// </summary>
	internal class AboutDlg : System.Windows.Forms.Form
	{
		private Version m_version;

		private System.Windows.Forms.Button closeBtn;
		private System.Windows.Forms.Label label1;
		private System.Windows.Forms.Label versionLB;
		private System.Windows.Forms.Label label4;
		private System.Windows.Forms.Label label2;
		private System.Windows.Forms.Label label3;
		private System.Windows.Forms.PictureBox pictureBox1;

		public AboutDlg()
		{
			//
			// Required for Windows Form Designer support
			//
			InitializeComponent();
		}

		#region Windows Form Designer generated code
		/// <summary>
		/// Required method for Designer support - do not modify
		/// the contents of this method with the code editor.
		/// </summary>
		private void InitializeComponent()
		{
			this.closeBtn = new System.Windows.Forms.Button();
			this.label1 = new System.Windows.Forms.Label();
			this.versionLB = new System.Windows.Forms.Label();
			this.label4 = new System.Windows.Forms.Label();
			this.label2 = new System.Windows.Forms.Label();
			this.label3 = new System.Windows.Forms.Label();
			this.pictureBox1 = new System.Windows.Forms.PictureBox();
			this.SuspendLayout();
			// 
			// closeBtn
			// 
			this.closeBtn.DialogResult = System.Windows.Forms.DialogResult.OK;
			this.closeBtn.Location = new System.Drawing.Point(264, 192);
			this.closeBtn.Name = "closeBtn";
			this.closeBtn.Size = new System.Drawing.Size(80, 24);
			this.closeBtn.TabIndex = 5;
			this.closeBtn.Text = "Close";
			// 
			// label1
			// 
			this.label1.Location = new System.Drawing.Point(56, 24);
			this.label1.Name = "label1";
			this.label1.Size = new System.Drawing.Size(128, 20);
			this.label1.TabIndex = 0;
			this.label1.Text = "File Source";
			this.label1.TextAlign = System.Drawing.ContentAlignment.MiddleLeft;
			// 
			// versionLB
			// 
			this.versionLB.Location = new System.Drawing.Point(56, 48);
			this.versionLB.Name = "versionLB";
			this.versionLB.Size = new System.Drawing.Size(128, 20);
			this.versionLB.TabIndex = 1;
			this.versionLB.Text = "Version";
			this.versionLB.TextAlign = System.Drawing.ContentAlignment.MiddleLeft;
			// 
			// label4
			// 
			this.label4.Location = new System.Drawing.Point(56, 72);
			this.label4.Name = "label4";
			this.label4.Size = new System.Drawing.Size(264, 28);
			this.label4.TabIndex = 2;
			this.label4.Text = "A plugin module for the DataBatcher application that comes built-in as standard.";
			// 
			// label2
			// 
			this.label2.Location = new System.Drawing.Point(56, 120);
			this.label2.Name = "label2";
			this.label2.Size = new System.Drawing.Size(256, 20);
			this.label2.TabIndex = 3;
			this.label2.Text = "Copyright © 2006 Example Software Ltd";
			this.label2.TextAlign = System.Drawing.ContentAlignment.MiddleLeft;
			// 
			// label3
			// 
			this.label3.Location = new System.Drawing.Point(56, 144);
			this.label3.Name = "label3";
			this.label3.Size = new System.Drawing.Size(226, 20);
			this.label3.TabIndex = 4;
			this.label3.Text = "All Rights Reserved";
			this.label3.TextAlign = System.Drawing.ContentAlignment.MiddleLeft;
			// 
			// pictureBox1
			// 
			this.pictureBox1.Image = new Bitmap(typeof(AboutDlg).Assembly.GetManifestResourceStream("Callerel.FileSource.FileSource_Icon32.gif"));
			this.pictureBox1.Location = new System.Drawing.Point(8, 16);
			this.pictureBox1.Name = "pictureBox1";
			this.pictureBox1.Size = new System.Drawing.Size(32, 32);
			this.pictureBox1.TabIndex = 6;
			this.pictureBox1.TabStop = false;
			// 
			// AboutDlg
			// 
			this.AcceptButton = this.closeBtn;
			this.AutoScaleBaseSize = new System.Drawing.Size(5, 13);
			this.CancelButton = this.closeBtn;
			this.ClientSize = new System.Drawing.Size(352, 225);
			this.Controls.Add(this.pictureBox1);
			this.Controls.Add(this.closeBtn);
			this.Controls.Add(this.label2);
			this.Controls.Add(this.label3);
			this.Controls.Add(this.label1);
			this.Controls.Add(this.versionLB);
			this.Controls.Add(this.label4);
			this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog;
			this.MaximizeBox = false;
			this.MinimizeBox = false;
			this.Name = "AboutDlg";
			this.ShowInTaskbar = false;
			this.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent;
			this.Text = "About File Source";
			this.Load += new System.EventHandler(this.AboutDlg_Load);
			this.ResumeLayout(false);

		}
		#endregion

		public void SetData(Version version)
		{
			m_version = version;
		}

		private void AboutDlg_Load(object sender, System.EventArgs e)
		{
			// Runs when the form loads, so SetData must have been called before the dialog is
			// shown; a null m_version would throw here.
			versionLB.Text = "Version " + m_version.ToString();
		}
	}
}
