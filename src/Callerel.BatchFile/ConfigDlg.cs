/*
 * Edits one step's configuration as XML. The caller gives the current XML, step name and number,
 * and the host services to SetData before showing the dialog. The Load handler copies the parsed
 * settings into the controls, OK serializes the controls into new XML, and GetData returns that
 * XML afterwards. Both radio buttons share one handler that enables only the selected mode's
 * controls.
 */
using System;
using System.Globalization;
using System.Windows.Forms;

using Callerel.DataBatcherModuleItf;

namespace Callerel.BatchFile
{
	/// <summary>
	/// The step configuration dialog: run a specific batch file, or generate one from a template
	/// and run it.
	/// </summary>
	internal class ConfigDlg : System.Windows.Forms.Form
	{
		private string m_stepName;
		private int m_stepNumber;
		private IModuleConfigServices m_services;
		/// <summary>
		/// Settings parsed in SetData; only the Load handler reads them, to fill the controls.
		/// </summary>
		private StepConfigSettings m_settings;
		/// <summary>
		/// Stays null unless OK is clicked, which is how the caller tells OK from Cancel through
		/// GetData.
		/// </summary>
		private string m_newConfigXml;
		private System.Windows.Forms.GroupBox configGB;
		private System.Windows.Forms.RadioButton specificRB;
		private System.Windows.Forms.TextBox batchPathTB;
		private System.Windows.Forms.Button browseBtn;
		private System.Windows.Forms.RadioButton templateRB;
		private System.Windows.Forms.TextBox templateTB;
		private System.Windows.Forms.Label label1;
		private System.Windows.Forms.Label templateFileLabel;
		private System.Windows.Forms.TextBox templateFileTB;
		private System.Windows.Forms.Button templateBrowseBtn;
		private System.Windows.Forms.Label label2;
		private System.Windows.Forms.CheckBox autoDeleteCB;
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
			this.specificRB = new System.Windows.Forms.RadioButton();
			this.batchPathTB = new System.Windows.Forms.TextBox();
			this.browseBtn = new System.Windows.Forms.Button();
			this.templateRB = new System.Windows.Forms.RadioButton();
			this.templateTB = new System.Windows.Forms.TextBox();
			this.label1 = new System.Windows.Forms.Label();
			this.templateFileLabel = new System.Windows.Forms.Label();
			this.templateFileTB = new System.Windows.Forms.TextBox();
			this.templateBrowseBtn = new System.Windows.Forms.Button();
			this.label2 = new System.Windows.Forms.Label();
			this.autoDeleteCB = new System.Windows.Forms.CheckBox();
			this.okBtn = new System.Windows.Forms.Button();
			this.cancelBtn = new System.Windows.Forms.Button();
			this.helpBtn = new System.Windows.Forms.Button();
			this.configGB.SuspendLayout();
			this.SuspendLayout();
			// 
			// configGB
			// 
			this.configGB.Controls.Add(this.specificRB);
			this.configGB.Controls.Add(this.batchPathTB);
			this.configGB.Controls.Add(this.browseBtn);
			this.configGB.Controls.Add(this.templateRB);
			this.configGB.Controls.Add(this.templateTB);
			this.configGB.Controls.Add(this.label1);
			this.configGB.Controls.Add(this.templateFileLabel);
			this.configGB.Controls.Add(this.templateFileTB);
			this.configGB.Controls.Add(this.templateBrowseBtn);
			this.configGB.Controls.Add(this.label2);
			this.configGB.Controls.Add(this.autoDeleteCB);
			this.configGB.Location = new System.Drawing.Point(8, 8);
			this.configGB.Name = "configGB";
			this.configGB.Size = new System.Drawing.Size(600, 408);
			this.configGB.TabIndex = 0;
			this.configGB.TabStop = false;
			this.configGB.Text = "Configuration";
			// 
			// specificRB
			// 
			this.specificRB.Location = new System.Drawing.Point(16, 20);
			this.specificRB.Name = "specificRB";
			this.specificRB.Size = new System.Drawing.Size(152, 20);
			this.specificRB.TabIndex = 0;
			this.specificRB.Text = "Run a &specific batch file:";
			this.specificRB.CheckedChanged += new System.EventHandler(this.modeRB_CheckedChanged);
			// 
			// batchPathTB
			// 
			this.batchPathTB.Location = new System.Drawing.Point(168, 20);
			this.batchPathTB.Name = "batchPathTB";
			this.batchPathTB.Size = new System.Drawing.Size(360, 20);
			this.batchPathTB.TabIndex = 1;
			// 
			// browseBtn
			// 
			this.browseBtn.Location = new System.Drawing.Point(536, 19);
			this.browseBtn.Name = "browseBtn";
			this.browseBtn.Size = new System.Drawing.Size(24, 23);
			this.browseBtn.TabIndex = 2;
			this.browseBtn.Text = "...";
			this.browseBtn.Click += new System.EventHandler(this.browseBtn_Click);
			// 
			// templateRB
			// 
			this.templateRB.Location = new System.Drawing.Point(16, 52);
			this.templateRB.Name = "templateRB";
			this.templateRB.Size = new System.Drawing.Size(400, 20);
			this.templateRB.TabIndex = 3;
			this.templateRB.Text = "&Generate a batch file from this template, then run it:";
			this.templateRB.CheckedChanged += new System.EventHandler(this.modeRB_CheckedChanged);
			// 
			// templateTB
			// 
			this.templateTB.AcceptsReturn = true;
			this.templateTB.AcceptsTab = true;
			this.templateTB.Location = new System.Drawing.Point(32, 76);
			this.templateTB.Multiline = true;
			this.templateTB.Name = "templateTB";
			this.templateTB.ScrollBars = System.Windows.Forms.ScrollBars.Both;
			this.templateTB.Size = new System.Drawing.Size(528, 192);
			this.templateTB.TabIndex = 4;
			this.templateTB.WordWrap = false;
			// 
			// label1
			// 
			this.label1.Location = new System.Drawing.Point(32, 272);
			this.label1.Name = "label1";
			this.label1.Size = new System.Drawing.Size(528, 44);
			this.label1.TabIndex = 5;
			this.label1.Text = "Placeholders: _fb_WorkFolder_, _fb_ErrorsAreFatal_, _fb_WarningsAreFatal_, _fb_NumFileItems_, " +
				"and for the n-th incoming item _fb_FileItem_Path_n_, _fb_FileItem_File_n_ (1 if it's a file) and " +
				"_fb_FileItem_Subs_n_ (1 if its subfolders are included).";
			// 
			// templateFileLabel
			// 
			this.templateFileLabel.Location = new System.Drawing.Point(32, 324);
			this.templateFileLabel.Name = "templateFileLabel";
			this.templateFileLabel.Size = new System.Drawing.Size(72, 20);
			this.templateFileLabel.TabIndex = 6;
			this.templateFileLabel.Text = "&Write it to:";
			this.templateFileLabel.TextAlign = System.Drawing.ContentAlignment.MiddleLeft;
			// 
			// templateFileTB
			// 
			this.templateFileTB.Location = new System.Drawing.Point(104, 324);
			this.templateFileTB.Name = "templateFileTB";
			this.templateFileTB.Size = new System.Drawing.Size(424, 20);
			this.templateFileTB.TabIndex = 7;
			// 
			// templateBrowseBtn
			// 
			this.templateBrowseBtn.Location = new System.Drawing.Point(536, 323);
			this.templateBrowseBtn.Name = "templateBrowseBtn";
			this.templateBrowseBtn.Size = new System.Drawing.Size(24, 23);
			this.templateBrowseBtn.TabIndex = 8;
			this.templateBrowseBtn.Text = "...";
			this.templateBrowseBtn.Click += new System.EventHandler(this.templateBrowseBtn_Click);
			// 
			// label2
			// 
			this.label2.Location = new System.Drawing.Point(104, 348);
			this.label2.Name = "label2";
			this.label2.Size = new System.Drawing.Size(456, 20);
			this.label2.TabIndex = 9;
			this.label2.Text = "Leave it blank to have the file named automatically in the job's Work Folder.";
			// 
			// autoDeleteCB
			// 
			this.autoDeleteCB.Location = new System.Drawing.Point(32, 376);
			this.autoDeleteCB.Name = "autoDeleteCB";
			this.autoDeleteCB.Size = new System.Drawing.Size(296, 20);
			this.autoDeleteCB.TabIndex = 10;
			this.autoDeleteCB.Text = "&Delete the generated batch file after running it";
			// 
			// okBtn
			// 
			this.okBtn.DialogResult = System.Windows.Forms.DialogResult.OK;
			this.okBtn.Location = new System.Drawing.Point(352, 424);
			this.okBtn.Name = "okBtn";
			this.okBtn.Size = new System.Drawing.Size(80, 24);
			this.okBtn.TabIndex = 1;
			this.okBtn.Text = "OK";
			this.okBtn.Click += new System.EventHandler(this.okBtn_Click);
			// 
			// cancelBtn
			// 
			this.cancelBtn.DialogResult = System.Windows.Forms.DialogResult.Cancel;
			this.cancelBtn.Location = new System.Drawing.Point(440, 424);
			this.cancelBtn.Name = "cancelBtn";
			this.cancelBtn.Size = new System.Drawing.Size(80, 24);
			this.cancelBtn.TabIndex = 2;
			this.cancelBtn.Text = "Cancel";
			// 
			// helpBtn
			// 
			this.helpBtn.Location = new System.Drawing.Point(528, 424);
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
			this.ClientSize = new System.Drawing.Size(618, 457);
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
			this.Text = "Batch File Module";
			this.Load += new System.EventHandler(this.ConfigDlg_Load);
			this.HelpRequested += new System.Windows.Forms.HelpEventHandler(this.ConfigDlg_HelpRequested);
			this.configGB.ResumeLayout(false);
			this.ResumeLayout(false);

		}
		#endregion

		/// <summary>
		/// Must be called before the dialog is shown, because the Load handler reads
		/// m_stepName.Length and m_settings.
		/// </summary>
		public void SetData(string configXml, string stepName, int stepNumber, IModuleConfigServices services)
		{
			m_stepName = stepName;
			m_stepNumber = stepNumber;
			m_services = services;

			// A configuration that can't be read is shown as the defaults.
			m_settings = new StepConfigSettings();
			try
			{
				m_settings.Load(configXml);
			}
			catch
			{
				// A fresh object replaces the one Load failed on, so no value it set before the
				// failure is kept.
				m_settings = new StepConfigSettings();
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
			// For example, step 3 with no name gives "Configuration of step number 3", and a step
			// named "Copy" gives "Configuration of 'Copy', step number 3".
			if (m_stepName.Length == 0)
				configGB.Text = String.Format(CultureInfo.CurrentCulture, "Configuration of step number {0}", m_stepNumber);
			else
				configGB.Text = String.Format(CultureInfo.CurrentCulture, "Configuration of '{0}', step number {1}", m_stepName, m_stepNumber);

			// Both radio buttons start unchecked, so checking either one raises CheckedChanged and
			// the shared handler enables that mode's controls.
			if (m_settings.RunSpecificBatchFile)
				specificRB.Checked = true;
			else
				templateRB.Checked = true;
			// The fields of the unselected mode are filled too, so switching modes still shows the
			// stored values.
			batchPathTB.Text = m_settings.BatchFilePathnameToRun;
			templateTB.Text = m_settings.TemplateText;
			templateFileTB.Text = m_settings.TemplateFilePathname;
			autoDeleteCB.Checked = m_settings.AutoDeleteTemplateFile;
		}

		private void okBtn_Click(object sender, System.EventArgs e)
		{
			// Values for both modes are saved whatever mode is selected, so the unused mode's text
			// survives in the XML. The button's DialogResult closes the form after this handler.
			StepConfigSettings settings = new StepConfigSettings();
			settings.RunSpecificBatchFile = specificRB.Checked;
			settings.BatchFilePathnameToRun = batchPathTB.Text;
			settings.TemplateText = templateTB.Text;
			settings.TemplateFilePathname = templateFileTB.Text;
			settings.AutoDeleteTemplateFile = autoDeleteCB.Checked;
			m_newConfigXml = settings.Save();
		}

		private void modeRB_CheckedChanged(object sender, System.EventArgs e)
		{
			// Each switch raises CheckedChanged on both buttons, and the handler reads both
			// states, so either call leaves the controls consistent.
			batchPathTB.Enabled = browseBtn.Enabled = specificRB.Checked;
			templateTB.Enabled = label1.Enabled = templateFileLabel.Enabled = templateFileTB.Enabled =
				templateBrowseBtn.Enabled = label2.Enabled = autoDeleteCB.Enabled = templateRB.Checked;
		}

		private void browseBtn_Click(object sender, System.EventArgs e)
		{
			using (OpenFileDialog openFileDialog = new OpenFileDialog())
			{
				openFileDialog.Title = "Specify the batch file to run";
				openFileDialog.Filter = "Batch Files (*.bat; *.cmd)|*.bat;*.cmd|All Files (*.*)|*.*";
				if (openFileDialog.ShowDialog(this) == DialogResult.OK)
					batchPathTB.Text = openFileDialog.FileName;
			}
		}

		private void templateBrowseBtn_Click(object sender, System.EventArgs e)
		{
			using (SaveFileDialog saveFileDialog = new SaveFileDialog())
			{
				saveFileDialog.Title = "Specify the batch file to generate";
				saveFileDialog.Filter = "Batch Files (*.bat; *.cmd)|*.bat;*.cmd|All Files (*.*)|*.*";
				// The file is written again on every run, so no prompt.
				saveFileDialog.OverwritePrompt = false;
				if (saveFileDialog.ShowDialog(this) == DialogResult.OK)
					templateFileTB.Text = saveFileDialog.FileName;
			}
		}

		private void helpBtn_Click(object sender, System.EventArgs e)
		{
			m_services.ShowBuiltInHelpPage("BatchFileModule_ConfigDlg");
		}

		private void ConfigDlg_HelpRequested(object sender, System.Windows.Forms.HelpEventArgs hlpevent)
		{
			// F1 opens the same page as the Help button.
			hlpevent.Handled = true;
			// Raising helpBtn's Click sends F1 through helpBtn_Click, and setting Handled stops
			// the default help processing.
			this.InvokeOnClick(helpBtn, new EventArgs());
		}
	}
}
