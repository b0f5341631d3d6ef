/*
 * Edits a file-source step, which takes its files either from a FileSet kept in the step or from
 * the path of a FileSet file. The caller calls SetData with the stored XML, shows the dialog, then
 * calls GetData. SetData loads the Sources and gives the file set control a copy. The Load handler
 * fills in the title, the path box and the radio buttons. On OK, the dialog builds a fresh Sources
 * holding both kinds of source, selects one and saves the result as the new XML. The form also
 * serves as the control's container, moving the accept button while the list has focus.
 */
using System;
using System.Globalization;
using System.Windows.Forms;

using Callerel.DataBatcherModuleItf;

namespace Callerel.FileSource
{
	/// <summary>
	/// The step configuration dialog: the files come either from a FileSet held in the step or
	/// from a FileSet file.
	/// </summary>
	internal class ConfigDlg : System.Windows.Forms.Form, IFileSetControlContainer
	{
		private string m_stepName;
		private int m_stepNumber;
		private IModuleConfigServices m_services;
		private Sources m_sources;
		/// <summary>
		/// Written only by okBtn_Click; the incoming XML is never altered here.
		/// </summary>
		private string m_newConfigXml;
		private System.Windows.Forms.GroupBox configGB;
		private System.Windows.Forms.GroupBox groupBox1;
		private System.Windows.Forms.RadioButton containedFileSetRB;
		private Callerel.DataBatcherModuleItf.FileSetUC sourceFileSetUC;
		private System.Windows.Forms.Label label1;
		private System.Windows.Forms.RadioButton fileSetFileRB;
		private System.Windows.Forms.TextBox fileSetFilePathTB;
		private System.Windows.Forms.Button browseBtn;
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
			this.containedFileSetRB = new System.Windows.Forms.RadioButton();
			this.sourceFileSetUC = new Callerel.DataBatcherModuleItf.FileSetUC();
			this.label1 = new System.Windows.Forms.Label();
			this.fileSetFileRB = new System.Windows.Forms.RadioButton();
			this.fileSetFilePathTB = new System.Windows.Forms.TextBox();
			this.browseBtn = new System.Windows.Forms.Button();
			this.okBtn = new System.Windows.Forms.Button();
			this.cancelBtn = new System.Windows.Forms.Button();
			this.helpBtn = new System.Windows.Forms.Button();
			this.configGB.SuspendLayout();
			this.groupBox1.SuspendLayout();
			this.SuspendLayout();
			// 
			// configGB
			// 
			this.configGB.Controls.Add(this.groupBox1);
			this.configGB.Location = new System.Drawing.Point(8, 8);
			this.configGB.Name = "configGB";
			this.configGB.Size = new System.Drawing.Size(600, 336);
			this.configGB.TabIndex = 0;
			this.configGB.TabStop = false;
			this.configGB.Text = "Configuration";
			// 
			// groupBox1
			// 
			this.groupBox1.Controls.Add(this.containedFileSetRB);
			this.groupBox1.Controls.Add(this.sourceFileSetUC);
			this.groupBox1.Controls.Add(this.label1);
			this.groupBox1.Controls.Add(this.fileSetFileRB);
			this.groupBox1.Controls.Add(this.fileSetFilePathTB);
			this.groupBox1.Controls.Add(this.browseBtn);
			this.groupBox1.Location = new System.Drawing.Point(16, 16);
			this.groupBox1.Name = "groupBox1";
			this.groupBox1.Size = new System.Drawing.Size(568, 304);
			this.groupBox1.TabIndex = 0;
			this.groupBox1.TabStop = false;
			this.groupBox1.Text = "Files to Supply to the Next Step";
			// 
			// containedFileSetRB
			// 
			this.containedFileSetRB.Location = new System.Drawing.Point(16, 16);
			this.containedFileSetRB.Name = "containedFileSetRB";
			this.containedFileSetRB.Size = new System.Drawing.Size(88, 20);
			this.containedFileSetRB.TabIndex = 0;
			this.containedFileSetRB.Text = "&These files:";
			this.containedFileSetRB.CheckedChanged += new System.EventHandler(this.sourceRB_CheckedChanged);
			// 
			// sourceFileSetUC
			// 
			this.sourceFileSetUC.Location = new System.Drawing.Point(104, 16);
			this.sourceFileSetUC.Name = "sourceFileSetUC";
			this.sourceFileSetUC.Size = new System.Drawing.Size(456, 200);
			this.sourceFileSetUC.TabIndex = 1;
			// 
			// label1
			// 
			this.label1.Location = new System.Drawing.Point(16, 224);
			this.label1.Name = "label1";
			this.label1.Size = new System.Drawing.Size(544, 32);
			this.label1.TabIndex = 2;
			this.label1.Text = "Specify individual files or folders, or wildcard specifications for multiple files.  " +
				"The items are passed on to the next step in the job as they are listed here.";
			// 
			// fileSetFileRB
			// 
			this.fileSetFileRB.Location = new System.Drawing.Point(16, 264);
			this.fileSetFileRB.Name = "fileSetFileRB";
			this.fileSetFileRB.Size = new System.Drawing.Size(104, 20);
			this.fileSetFileRB.TabIndex = 3;
			this.fileSetFileRB.Text = "A &FileSet file:";
			this.fileSetFileRB.CheckedChanged += new System.EventHandler(this.sourceRB_CheckedChanged);
			// 
			// fileSetFilePathTB
			// 
			this.fileSetFilePathTB.Location = new System.Drawing.Point(120, 264);
			this.fileSetFilePathTB.Name = "fileSetFilePathTB";
			this.fileSetFilePathTB.Size = new System.Drawing.Size(408, 20);
			this.fileSetFilePathTB.TabIndex = 4;
			// 
			// browseBtn
			// 
			this.browseBtn.Location = new System.Drawing.Point(536, 263);
			this.browseBtn.Name = "browseBtn";
			this.browseBtn.Size = new System.Drawing.Size(24, 23);
			this.browseBtn.TabIndex = 5;
			this.browseBtn.Text = "...";
			this.browseBtn.Click += new System.EventHandler(this.browseBtn_Click);
			// 
			// okBtn
			// 
			this.okBtn.DialogResult = System.Windows.Forms.DialogResult.OK;
			this.okBtn.Location = new System.Drawing.Point(352, 352);
			this.okBtn.Name = "okBtn";
			this.okBtn.Size = new System.Drawing.Size(80, 24);
			this.okBtn.TabIndex = 1;
			this.okBtn.Text = "OK";
			this.okBtn.Click += new System.EventHandler(this.okBtn_Click);
			// 
			// cancelBtn
			// 
			this.cancelBtn.DialogResult = System.Windows.Forms.DialogResult.Cancel;
			this.cancelBtn.Location = new System.Drawing.Point(440, 352);
			this.cancelBtn.Name = "cancelBtn";
			this.cancelBtn.Size = new System.Drawing.Size(80, 24);
			this.cancelBtn.TabIndex = 2;
			this.cancelBtn.Text = "Cancel";
			// 
			// helpBtn
			// 
			this.helpBtn.Location = new System.Drawing.Point(528, 352);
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
			this.ClientSize = new System.Drawing.Size(618, 385);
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
			this.Text = "File Source Module";
			this.Load += new System.EventHandler(this.ConfigDlg_Load);
			this.HelpRequested += new System.Windows.Forms.HelpEventHandler(this.ConfigDlg_HelpRequested);
			this.configGB.ResumeLayout(false);
			this.groupBox1.ResumeLayout(false);
			this.ResumeLayout(false);

		}
		#endregion

		/// <summary>
		/// Must run before the form loads, because ConfigDlg_Load reads m_stepName and m_sources,
		/// which are set here.
		/// </summary>
		public void SetData(string configXml, string stepName, int stepNumber, IModuleConfigServices services)
		{
			m_stepName = stepName;
			m_stepNumber = stepNumber;
			m_services = services;

			// A configuration that can't be read is shown as the defaults: no files.
			m_sources = new Sources();
			try
			{
				m_sources.Load(configXml);
			}
			catch
			{
				m_sources = new Sources();
			}

			// The control edits a copy, so a cancelled dialog leaves the step's FileSet alone.
			FileSet fileSet = new FileSet();
			// If several contained sources are stored, the last one's FileSet wins; with none, the
			// control starts with an empty set.
			foreach (Source source in m_sources)
			{
				if (source is ContainedFileSetSource)
					fileSet = ((ContainedFileSetSource)source).FileSet.Clone();
			}
			// Cleared after cloning so the control starts with an unmodified set, whatever flag
			// the stored FileSet carried.
			fileSet.Modified = false;
			sourceFileSetUC.UseFileSet(fileSet);
			// Registers this form so the control calls the IFileSetControlContainer members below.
			sourceFileSetUC.FileSetControlContainer = this;
			sourceFileSetUC.MessageBoxCaption = "File Source Module";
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
			// Example: with an empty name and step 3 the title reads "Configuration of step number
			// 3"; with the name "Copy" it reads "Configuration of 'Copy', step number 3".
			if (m_stepName.Length == 0)
				configGB.Text = String.Format(CultureInfo.CurrentCulture, "Configuration of step number {0}", m_stepNumber);
			else
				configGB.Text = String.Format(CultureInfo.CurrentCulture, "Configuration of '{0}', step number {1}", m_stepName, m_stepNumber);

			// Restores the stored path even when the contained set is selected, so it is still
			// there if the user switches options.
			foreach (Source source in m_sources)
			{
				if (source is FileSetFileSource)
					fileSetFilePathTB.Text = ((FileSetFileSource)source).Pathname;
			}
			// Checking a button raises CheckedChanged, which enables the matching inputs; anything
			// but a file source, including no selection, falls back to the contained set.
			if (m_sources.SelectedSource is FileSetFileSource)
				fileSetFileRB.Checked = true;
			else
				containedFileSetRB.Checked = true;
		}

		private void okBtn_Click(object sender, System.EventArgs e)
		{
			// Both sources are always saved, so the file list and the path both survive whichever
			// option is not selected.
			ContainedFileSetSource containedSource = new ContainedFileSetSource();
			containedSource.FileSet = sourceFileSetUC.FileSet;
			FileSetFileSource fileSource = new FileSetFileSource();
			fileSource.Pathname = fileSetFilePathTB.Text;

			Sources sources = new Sources();
			sources.AddSource(containedSource);
			sources.AddSource(fileSource);
			// Choosing the contained set makes no SelectSource call; the selection is left as
			// Sources holds it after the two AddSource calls.
			if (fileSetFileRB.Checked)
				sources.SelectSource(fileSource);
			m_newConfigXml = sources.Save();
		}

		private void browseBtn_Click(object sender, System.EventArgs e)
		{
			using (OpenFileDialog openFileDialog = new OpenFileDialog())
			{
				openFileDialog.Title = "Specify the FileSet file";
				openFileDialog.Filter = "FileSet Files (*.dbfs)|*.dbfs|All Files (*.*)|*.*";
				// A path to a file that does not exist yet is accepted.
				openFileDialog.CheckFileExists = false;
				if (openFileDialog.ShowDialog(this) == DialogResult.OK)
					fileSetFilePathTB.Text = openFileDialog.FileName;
			}
		}

		private void helpBtn_Click(object sender, System.EventArgs e)
		{
			m_services.ShowBuiltInHelpPage("FileSourceModule_ConfigDlg");
		}

		private void ConfigDlg_HelpRequested(object sender, System.Windows.Forms.HelpEventArgs hlpevent)
		{
			// F1 opens the same page as the Help button.
			hlpevent.Handled = true;
			this.InvokeOnClick(helpBtn, new EventArgs());
		}

		/// <summary>
		/// Both radio buttons share this handler, so only the checked option's inputs stay enabled.
		/// </summary>
		private void sourceRB_CheckedChanged(object sender, System.EventArgs e)
		{
			sourceFileSetUC.Enabled = containedFileSetRB.Checked;
			fileSetFilePathTB.Enabled = fileSetFileRB.Checked;
			browseBtn.Enabled = fileSetFileRB.Checked;
		}

		#region IFileSetControlContainer Members

		void IFileSetControlContainer.OnItemsListEnter()
		{
			// Enter acts in the list rather than pressing OK while the list has the focus.
			AcceptButton = null;
		}

		/// <summary>
		/// Restores OK as the accept button once the focus leaves the list.
		/// </summary>
		void IFileSetControlContainer.OnItemsListLeave()
		{
			AcceptButton = okBtn;
		}

		bool IFileSetControlContainer.OnAddFiles(OpenFileDialog openFileDialog)
		{
			return true;
		}

		bool IFileSetControlContainer.OnAddFolder(FolderBrowserDialog folderBrowserDialog)
		{
			return true;
		}

		#endregion
	}
}
