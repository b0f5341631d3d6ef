/*
 * Edits one step's configuration as two output actions: writing the incoming filenames to a text
 * file, and saving them as a FileSet file. The caller passes the configuration XML to SetData,
 * which parses it into one action of each kind or falls back to disabled defaults. The Load
 * handler then copies those actions into the controls. Clicking OK rebuilds both actions from the
 * controls and serializes them to new XML, which GetData hands back. Each Enabled check box greys
 * out its own path, browse and append controls.
 */
using System;
using System.Globalization;
using System.Windows.Forms;

using Callerel.DataBatcherModuleItf;

namespace Callerel.FileSink
{
	/// <summary>
	/// The step configuration dialog: where the incoming filenames are written as text and saved as
	/// a FileSet file.
	/// </summary>
	internal class ConfigDlg : System.Windows.Forms.Form
	{
		private string m_stepName;
		private int m_stepNumber;
		private IModuleConfigServices m_services;
		private WriteFilenamesAction m_writeAction;
		private SaveFileSetAction m_saveAction;
		private string m_newConfigXml;
		private System.Windows.Forms.GroupBox configGB;
		private System.Windows.Forms.GroupBox groupBox1;
		private System.Windows.Forms.CheckBox writeEnabledCB;
		private System.Windows.Forms.Label writePathLabel;
		private System.Windows.Forms.TextBox writePathTB;
		private System.Windows.Forms.Button writeBrowseBtn;
		private System.Windows.Forms.CheckBox writeAppendCB;
		private System.Windows.Forms.GroupBox groupBox2;
		private System.Windows.Forms.CheckBox saveEnabledCB;
		private System.Windows.Forms.Label savePathLabel;
		private System.Windows.Forms.TextBox savePathTB;
		private System.Windows.Forms.Button saveBrowseBtn;
		private System.Windows.Forms.CheckBox saveAppendCB;
		private System.Windows.Forms.Label label1;
		private System.Windows.Forms.Button okBtn;
		private System.Windows.Forms.Button cancelBtn;
		private System.Windows.Forms.Button helpBtn;

		public ConfigDlg()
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
			this.configGB = new System.Windows.Forms.GroupBox();
			this.groupBox1 = new System.Windows.Forms.GroupBox();
			this.writeEnabledCB = new System.Windows.Forms.CheckBox();
			this.writePathLabel = new System.Windows.Forms.Label();
			this.writePathTB = new System.Windows.Forms.TextBox();
			this.writeBrowseBtn = new System.Windows.Forms.Button();
			this.writeAppendCB = new System.Windows.Forms.CheckBox();
			this.groupBox2 = new System.Windows.Forms.GroupBox();
			this.saveEnabledCB = new System.Windows.Forms.CheckBox();
			this.savePathLabel = new System.Windows.Forms.Label();
			this.savePathTB = new System.Windows.Forms.TextBox();
			this.saveBrowseBtn = new System.Windows.Forms.Button();
			this.saveAppendCB = new System.Windows.Forms.CheckBox();
			this.label1 = new System.Windows.Forms.Label();
			this.okBtn = new System.Windows.Forms.Button();
			this.cancelBtn = new System.Windows.Forms.Button();
			this.helpBtn = new System.Windows.Forms.Button();
			this.configGB.SuspendLayout();
			this.groupBox1.SuspendLayout();
			this.groupBox2.SuspendLayout();
			this.SuspendLayout();
			// 
			// configGB
			// 
			this.configGB.Controls.Add(this.groupBox1);
			this.configGB.Controls.Add(this.groupBox2);
			this.configGB.Controls.Add(this.label1);
			this.configGB.Location = new System.Drawing.Point(8, 8);
			this.configGB.Name = "configGB";
			this.configGB.Size = new System.Drawing.Size(600, 248);
			this.configGB.TabIndex = 0;
			this.configGB.TabStop = false;
			this.configGB.Text = "Configuration";
			// 
			// groupBox1
			// 
			this.groupBox1.Controls.Add(this.writeEnabledCB);
			this.groupBox1.Controls.Add(this.writePathLabel);
			this.groupBox1.Controls.Add(this.writePathTB);
			this.groupBox1.Controls.Add(this.writeBrowseBtn);
			this.groupBox1.Controls.Add(this.writeAppendCB);
			this.groupBox1.Location = new System.Drawing.Point(16, 16);
			this.groupBox1.Name = "groupBox1";
			this.groupBox1.Size = new System.Drawing.Size(568, 84);
			this.groupBox1.TabIndex = 0;
			this.groupBox1.TabStop = false;
			this.groupBox1.Text = "Write the Filenames to a Text File";
			// 
			// writeEnabledCB
			// 
			this.writeEnabledCB.Location = new System.Drawing.Point(16, 20);
			this.writeEnabledCB.Name = "writeEnabledCB";
			this.writeEnabledCB.Size = new System.Drawing.Size(80, 20);
			this.writeEnabledCB.TabIndex = 0;
			this.writeEnabledCB.Text = "&Enabled";
			this.writeEnabledCB.CheckedChanged += new System.EventHandler(this.enabledCB_CheckedChanged);
			// 
			// writePathLabel
			// 
			this.writePathLabel.Location = new System.Drawing.Point(104, 20);
			this.writePathLabel.Name = "writePathLabel";
			this.writePathLabel.Size = new System.Drawing.Size(56, 20);
			this.writePathLabel.TabIndex = 1;
			this.writePathLabel.Text = "&Pathname:";
			this.writePathLabel.TextAlign = System.Drawing.ContentAlignment.MiddleLeft;
			// 
			// writePathTB
			// 
			this.writePathTB.Location = new System.Drawing.Point(160, 20);
			this.writePathTB.Name = "writePathTB";
			this.writePathTB.Size = new System.Drawing.Size(368, 20);
			this.writePathTB.TabIndex = 2;
			// 
			// writeBrowseBtn
			// 
			this.writeBrowseBtn.Location = new System.Drawing.Point(536, 19);
			this.writeBrowseBtn.Name = "writeBrowseBtn";
			this.writeBrowseBtn.Size = new System.Drawing.Size(24, 23);
			this.writeBrowseBtn.TabIndex = 3;
			this.writeBrowseBtn.Text = "...";
			this.writeBrowseBtn.Click += new System.EventHandler(this.writeBrowseBtn_Click);
			// 
			// writeAppendCB
			// 
			this.writeAppendCB.Location = new System.Drawing.Point(160, 52);
			this.writeAppendCB.Name = "writeAppendCB";
			this.writeAppendCB.Size = new System.Drawing.Size(280, 20);
			this.writeAppendCB.TabIndex = 4;
			this.writeAppendCB.Text = "&Append the filenames if the file already exists";
			// 
			// groupBox2
			// 
			this.groupBox2.Controls.Add(this.saveEnabledCB);
			this.groupBox2.Controls.Add(this.savePathLabel);
			this.groupBox2.Controls.Add(this.savePathTB);
			this.groupBox2.Controls.Add(this.saveBrowseBtn);
			this.groupBox2.Controls.Add(this.saveAppendCB);
			this.groupBox2.Location = new System.Drawing.Point(16, 108);
			this.groupBox2.Name = "groupBox2";
			this.groupBox2.Size = new System.Drawing.Size(568, 84);
			this.groupBox2.TabIndex = 1;
			this.groupBox2.TabStop = false;
			this.groupBox2.Text = "Save the Filenames as a FileSet File";
			// 
			// saveEnabledCB
			// 
			this.saveEnabledCB.Location = new System.Drawing.Point(16, 20);
			this.saveEnabledCB.Name = "saveEnabledCB";
			this.saveEnabledCB.Size = new System.Drawing.Size(80, 20);
			this.saveEnabledCB.TabIndex = 0;
			this.saveEnabledCB.Text = "E&nabled";
			this.saveEnabledCB.CheckedChanged += new System.EventHandler(this.enabledCB_CheckedChanged);
			// 
			// savePathLabel
			// 
			this.savePathLabel.Location = new System.Drawing.Point(104, 20);
			this.savePathLabel.Name = "savePathLabel";
			this.savePathLabel.Size = new System.Drawing.Size(56, 20);
			this.savePathLabel.TabIndex = 1;
			this.savePathLabel.Text = "Pa&thname:";
			this.savePathLabel.TextAlign = System.Drawing.ContentAlignment.MiddleLeft;
			// 
			// savePathTB
			// 
			this.savePathTB.Location = new System.Drawing.Point(160, 20);
			this.savePathTB.Name = "savePathTB";
			this.savePathTB.Size = new System.Drawing.Size(368, 20);
			this.savePathTB.TabIndex = 2;
			// 
			// saveBrowseBtn
			// 
			this.saveBrowseBtn.Location = new System.Drawing.Point(536, 19);
			this.saveBrowseBtn.Name = "saveBrowseBtn";
			this.saveBrowseBtn.Size = new System.Drawing.Size(24, 23);
			this.saveBrowseBtn.TabIndex = 3;
			this.saveBrowseBtn.Text = "...";
			this.saveBrowseBtn.Click += new System.EventHandler(this.saveBrowseBtn_Click);
			// 
			// saveAppendCB
			// 
			this.saveAppendCB.Location = new System.Drawing.Point(160, 52);
			this.saveAppendCB.Name = "saveAppendCB";
			this.saveAppendCB.Size = new System.Drawing.Size(280, 20);
			this.saveAppendCB.TabIndex = 4;
			this.saveAppendCB.Text = "Append the file&names if the file already exists";
			// 
			// label1
			// 
			this.label1.Location = new System.Drawing.Point(16, 200);
			this.label1.Name = "label1";
			this.label1.Size = new System.Drawing.Size(568, 40);
			this.label1.TabIndex = 2;
			this.label1.Text = "A relative pathname is taken as relative to the job's Work Folder, and %My Documents% and " +
				"%Desktop% are resolved at run-time.  Without an extension, .txt or .dbfs is added.";
			// 
			// okBtn
			// 
			this.okBtn.DialogResult = System.Windows.Forms.DialogResult.OK;
			this.okBtn.Location = new System.Drawing.Point(352, 264);
			this.okBtn.Name = "okBtn";
			this.okBtn.Size = new System.Drawing.Size(80, 24);
			this.okBtn.TabIndex = 1;
			this.okBtn.Text = "OK";
			this.okBtn.Click += new System.EventHandler(this.okBtn_Click);
			// 
			// cancelBtn
			// 
			this.cancelBtn.DialogResult = System.Windows.Forms.DialogResult.Cancel;
			this.cancelBtn.Location = new System.Drawing.Point(440, 264);
			this.cancelBtn.Name = "cancelBtn";
			this.cancelBtn.Size = new System.Drawing.Size(80, 24);
			this.cancelBtn.TabIndex = 2;
			this.cancelBtn.Text = "Cancel";
			// 
			// helpBtn
			// 
			this.helpBtn.Location = new System.Drawing.Point(528, 264);
			this.helpBtn.Name = "helpBtn";
			this.helpBtn.Size = new System.Drawing.Size(80, 24);
			this.helpBtn.TabIndex = 3;
			this.helpBtn.Text = "Help";
			this.helpBtn.Click += new System.EventHandler(this.helpBtn_Click);
			// 
			// ConfigDlg
			// 
			this.AcceptButton = this.okBtn;
			this.AutoScaleBaseSize = new System.Drawing.Size(5, 13);
			this.CancelButton = this.cancelBtn;
			this.ClientSize = new System.Drawing.Size(618, 297);
			this.Controls.Add(this.configGB);
			this.Controls.Add(this.okBtn);
			this.Controls.Add(this.cancelBtn);
			this.Controls.Add(this.helpBtn);
			this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog;
			this.MaximizeBox = false;
			this.MinimizeBox = false;
			this.Name = "ConfigDlg";
			this.ShowInTaskbar = false;
			this.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent;
			this.Text = "File Sink Module";
			this.Load += new System.EventHandler(this.ConfigDlg_Load);
			this.HelpRequested += new System.Windows.Forms.HelpEventHandler(this.ConfigDlg_HelpRequested);
			this.configGB.ResumeLayout(false);
			this.groupBox1.ResumeLayout(false);
			this.groupBox2.ResumeLayout(false);
			this.ResumeLayout(false);

		}
		#endregion

		public void SetData(string configXml, string stepName, int stepNumber, IModuleConfigServices services)
		{
			m_stepName = stepName;
			m_stepNumber = stepNumber;
			m_services = services;

			// A configuration that can't be read is shown as the defaults: both actions off.
			m_writeAction = new WriteFilenamesAction();
			m_saveAction = new SaveFileSetAction();
			Actions actions = new Actions();
			try
			{
				// Any parsing exception returns before the loop below, so nothing from a partly
				// read configuration is used.
				actions.Load(configXml);
			}
			catch
			{
				return;
			}
			// If the XML holds more than one action of a kind, the last one wins; actions of any
			// other type are ignored.
			foreach (Action action in actions)
			{
				if (action is WriteFilenamesAction)
					m_writeAction = (WriteFilenamesAction)action;
				else if (action is SaveFileSetAction)
					m_saveAction = (SaveFileSetAction)action;
			}
		}

		/// <summary>
		/// Gives null unless OK was clicked.
		/// </summary>
		public void GetData(out string configXml)
		{
			configXml = m_newConfigXml;
		}

		private void ConfigDlg_Load(object sender, System.EventArgs e)
		{
			// An empty step name gives a title with only the step number; a null name would throw
			// here, so SetData must be given a string.
			if (m_stepName.Length == 0)
				configGB.Text = String.Format(CultureInfo.CurrentCulture, "Configuration of step number {0}", m_stepNumber);
			else
				configGB.Text = String.Format(CultureInfo.CurrentCulture, "Configuration of '{0}', step number {1}", m_stepName, m_stepNumber);

			writeEnabledCB.Checked = m_writeAction.Enabled;
			writePathTB.Text = m_writeAction.Pathname;
			writeAppendCB.Checked = m_writeAction.Append;
			saveEnabledCB.Checked = m_saveAction.Enabled;
			savePathTB.Text = m_saveAction.Pathname;
			saveAppendCB.Checked = m_saveAction.Append;
			// This is called directly because setting Checked to its current value raises no
			// CheckedChanged, so an unchecked box would otherwise leave its controls enabled.
			enabledCB_CheckedChanged(this, EventArgs.Empty);
		}

		private void okBtn_Click(object sender, System.EventArgs e)
		{
			Actions actions = new Actions();
			// Both actions are always saved, even when disabled, so their path and append settings
			// survive being switched off.
			actions.AddAction(new WriteFilenamesAction(writePathTB.Text, writeAppendCB.Checked, writeEnabledCB.Checked));
			actions.AddAction(new SaveFileSetAction(savePathTB.Text, saveAppendCB.Checked, saveEnabledCB.Checked));
			// The XML is built here because okBtn's DialogResult closes the modal form once this
			// click has been handled.
			m_newConfigXml = actions.Save();
		}

		private void enabledCB_CheckedChanged(object sender, System.EventArgs e)
		{
			// The chained assignment gives all four controls of a group the state of that group's
			// Enabled box.
			writePathLabel.Enabled = writePathTB.Enabled = writeBrowseBtn.Enabled = writeAppendCB.Enabled = writeEnabledCB.Checked;
			savePathLabel.Enabled = savePathTB.Enabled = saveBrowseBtn.Enabled = saveAppendCB.Enabled = saveEnabledCB.Checked;
		}

		private void writeBrowseBtn_Click(object sender, System.EventArgs e)
		{
			Browse(writePathTB, "Specify the text file to write the filenames to", "Text Files (*.txt)|*.txt|All Files (*.*)|*.*");
		}

		private void saveBrowseBtn_Click(object sender, System.EventArgs e)
		{
			Browse(savePathTB, "Specify the FileSet file to save the filenames to", "FileSet Files (*.dbfs)|*.dbfs|All Files (*.*)|*.*");
		}

		private void Browse(TextBox pathTB, string title, string filter)
		{
			using (SaveFileDialog saveFileDialog = new SaveFileDialog())
			{
				saveFileDialog.Title = title;
				saveFileDialog.Filter = filter;
				// The file is usually appended to or replaced on every run, so no prompt.
				saveFileDialog.OverwritePrompt = false;
				// Seeding FileName with the current text opens the dialog at the configured path;
				// the text box changes only on OK, so cancelling keeps the old path.
				saveFileDialog.FileName = pathTB.Text;
				if (saveFileDialog.ShowDialog(this) == DialogResult.OK)
					pathTB.Text = saveFileDialog.FileName;
			}
		}

		private void helpBtn_Click(object sender, System.EventArgs e)
		{
			m_services.ShowBuiltInHelpPage("FileSinkModule_ConfigDlg");
		}

		private void ConfigDlg_HelpRequested(object sender, System.Windows.Forms.HelpEventArgs hlpevent)
		{
			// F1 opens the same page as the Help button.
			hlpevent.Handled = true;
			// InvokeOnClick raises helpBtn's Click event and so runs helpBtn_Click, which keeps
			// the help page name in one place.
			this.InvokeOnClick(helpBtn, new EventArgs());
		}
	}
}
