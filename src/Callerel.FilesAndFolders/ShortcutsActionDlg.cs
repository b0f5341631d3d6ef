using System;
using System.Drawing;
using System.ComponentModel;
using System.Windows.Forms;

using Callerel.DataBatcherModuleItf;

namespace Callerel.FilesAndFolders
{
	/// <summary>
	/// Dialog box for setting up the parameters of a ShortcutsAction.
	/// </summary>
	internal class ShortcutsActionDlg : System.Windows.Forms.Form, IFileSetControlContainer
	{
		#region Private data members

		/// <summary>
		/// The action to edit.
		/// </summary>
		private ShortcutsAction m_inAction;

		/// <summary>
		/// Interface for accessing module configuration services supplied by DataBatcher.
		/// </summary>
		private IModuleConfigServices m_services;

		/// <summary>
		/// The action that results from the user's edits.
		/// </summary>
		private ShortcutsAction m_outAction;

		#endregion Private data members

		#region Windows Form Designer generated code

		private System.Windows.Forms.Button cancelBtn;
		private System.Windows.Forms.Button okBtn;
		private System.Windows.Forms.Button helpBtn;
		private System.Windows.Forms.GroupBox groupBox1;
		private System.Windows.Forms.Label label1;
		private Callerel.DataBatcherModuleItf.FileSetUC sourceFileSetUC;
		private System.Windows.Forms.RadioButton incomingFileSetRB;
		private System.Windows.Forms.RadioButton sourceFilesRB;
		private System.Windows.Forms.GroupBox groupBox2;
		private System.Windows.Forms.Button browseBtn;
		private System.Windows.Forms.CheckBox ignoreFilesCB;
		private System.Windows.Forms.CheckBox ignoreFoldersCB;
		private System.Windows.Forms.CheckBox prefixNamesCB;
		private System.Windows.Forms.RadioButton createInSameLocationRB;
		private System.Windows.Forms.RadioButton createInSpecificLocationRB;
		private System.Windows.Forms.TextBox locationTB;
		private System.Windows.Forms.ErrorProvider infoProvider1;

		/// <summary>
		/// Required designer variable.
		/// </summary>
		private System.ComponentModel.Container components = null;

		#endregion Windows Form Designer generated code

		#region Constructors, destructor

		public ShortcutsActionDlg()
		{
			//
			// Required for Windows Form Designer support
			//
			InitializeComponent();
		}

		// Clean up any resources being used.
		protected override void Dispose( bool disposing )
		{
			if( disposing )
			{
				if(components != null)
				{
					components.Dispose();
				}
			}
			base.Dispose( disposing );
		}

		#endregion Constructors, destructor

		#region Windows Form Designer generated code

		/// <summary>
		/// Required method for Designer support - do not modify
		/// the contents of this method with the code editor.
		/// </summary>
		private void InitializeComponent()
		{
			System.Resources.ResourceManager resources = new System.Resources.ResourceManager(typeof(ShortcutsActionDlg));
			this.cancelBtn = new System.Windows.Forms.Button();
			this.okBtn = new System.Windows.Forms.Button();
			this.helpBtn = new System.Windows.Forms.Button();
			this.groupBox1 = new System.Windows.Forms.GroupBox();
			this.label1 = new System.Windows.Forms.Label();
			this.sourceFileSetUC = new Callerel.DataBatcherModuleItf.FileSetUC();
			this.incomingFileSetRB = new System.Windows.Forms.RadioButton();
			this.sourceFilesRB = new System.Windows.Forms.RadioButton();
			this.groupBox2 = new System.Windows.Forms.GroupBox();
			this.browseBtn = new System.Windows.Forms.Button();
			this.locationTB = new System.Windows.Forms.TextBox();
			this.ignoreFilesCB = new System.Windows.Forms.CheckBox();
			this.ignoreFoldersCB = new System.Windows.Forms.CheckBox();
			this.prefixNamesCB = new System.Windows.Forms.CheckBox();
			this.createInSameLocationRB = new System.Windows.Forms.RadioButton();
			this.createInSpecificLocationRB = new System.Windows.Forms.RadioButton();
			this.infoProvider1 = new System.Windows.Forms.ErrorProvider();
			this.groupBox1.SuspendLayout();
			this.groupBox2.SuspendLayout();
			this.SuspendLayout();
			// 
			// cancelBtn
			// 
			this.cancelBtn.DialogResult = System.Windows.Forms.DialogResult.Cancel;
			this.cancelBtn.Location = new System.Drawing.Point(408, 424);
			this.cancelBtn.Name = "cancelBtn";
			this.cancelBtn.Size = new System.Drawing.Size(80, 24);
			this.cancelBtn.TabIndex = 3;
			this.cancelBtn.Text = "Cancel";
			// 
			// okBtn
			// 
			this.okBtn.DialogResult = System.Windows.Forms.DialogResult.OK;
			this.okBtn.Location = new System.Drawing.Point(320, 424);
			this.okBtn.Name = "okBtn";
			this.okBtn.Size = new System.Drawing.Size(80, 24);
			this.okBtn.TabIndex = 2;
			this.okBtn.Text = "OK";
			this.okBtn.Click += new System.EventHandler(this.okBtn_Click);
			// 
			// helpBtn
			// 
			this.helpBtn.Location = new System.Drawing.Point(496, 424);
			this.helpBtn.Name = "helpBtn";
			this.helpBtn.Size = new System.Drawing.Size(80, 24);
			this.helpBtn.TabIndex = 4;
			this.helpBtn.Text = "Help";
			this.helpBtn.Click += new System.EventHandler(this.helpBtn_Click);
			// 
			// groupBox1
			// 
			this.groupBox1.Controls.AddRange(new System.Windows.Forms.Control[] {
																					this.label1,
																					this.sourceFileSetUC,
																					this.incomingFileSetRB,
																					this.sourceFilesRB});
			this.groupBox1.Location = new System.Drawing.Point(8, 8);
			this.groupBox1.Name = "groupBox1";
			this.groupBox1.Size = new System.Drawing.Size(568, 288);
			this.groupBox1.TabIndex = 0;
			this.groupBox1.TabStop = false;
			this.groupBox1.Text = "Files to create shortcuts to";
			// 
			// label1
			// 
			this.label1.Location = new System.Drawing.Point(16, 248);
			this.label1.Name = "label1";
			this.label1.Size = new System.Drawing.Size(544, 32);
			this.label1.TabIndex = 3;
			this.label1.Text = "Shortcuts will be created to those files and folders that exist.  Wildcard specif" +
				"ications are ignored, and subfolders are not searched.";
			// 
			// sourceFileSetUC
			// 
			this.sourceFileSetUC.AddFilesButtonEnabled = true;
			this.sourceFileSetUC.AddFolderButtonEnabled = true;
			this.sourceFileSetUC.AddFullPathnames = true;
			this.sourceFileSetUC.AllowDuplicates = true;
			this.sourceFileSetUC.FileSetControlContainer = null;
			this.sourceFileSetUC.Location = new System.Drawing.Point(104, 40);
			this.sourceFileSetUC.MessageBoxCaption = "DataBatcher";
			this.sourceFileSetUC.Name = "sourceFileSetUC";
			this.sourceFileSetUC.OpenFileDialogCheckFileExists = false;
			this.sourceFileSetUC.OpenFileDialogCheckPathExists = false;
			this.sourceFileSetUC.OpenFileDialogDereferenceLinks = true;
			this.sourceFileSetUC.OpenFileDialogFilter = "All Files (*.*)|*.*";
			this.sourceFileSetUC.OpenFileDialogFilterIndex = 1;
			this.sourceFileSetUC.OpenFileDialogTitle = "Add File Pathname(s)";
			this.sourceFileSetUC.RetainOpenFileDialogFilterIndex = false;
			this.sourceFileSetUC.Size = new System.Drawing.Size(456, 200);
			this.sourceFileSetUC.TabIndex = 2;
			this.sourceFileSetUC.UseSpecialFolderPathnames = false;
			// 
			// incomingFileSetRB
			// 
			this.incomingFileSetRB.Location = new System.Drawing.Point(16, 16);
			this.incomingFileSetRB.Name = "incomingFileSetRB";
			this.incomingFileSetRB.Size = new System.Drawing.Size(256, 20);
			this.incomingFileSetRB.TabIndex = 0;
			this.incomingFileSetRB.Text = "Files &supplied by the previous step in the job";
			this.incomingFileSetRB.CheckedChanged += new System.EventHandler(this.incomingFileSetRB_CheckedChanged);
			// 
			// sourceFilesRB
			// 
			this.sourceFilesRB.Location = new System.Drawing.Point(16, 40);
			this.sourceFilesRB.Name = "sourceFilesRB";
			this.sourceFilesRB.Size = new System.Drawing.Size(88, 20);
			this.sourceFilesRB.TabIndex = 1;
			this.sourceFilesRB.Text = "&These files:";
			this.sourceFilesRB.CheckedChanged += new System.EventHandler(this.sourceFilesRB_CheckedChanged);
			// 
			// groupBox2
			// 
			this.groupBox2.Controls.AddRange(new System.Windows.Forms.Control[] {
																					this.browseBtn,
																					this.locationTB,
																					this.ignoreFilesCB,
																					this.ignoreFoldersCB,
																					this.prefixNamesCB,
																					this.createInSameLocationRB,
																					this.createInSpecificLocationRB});
			this.groupBox2.Location = new System.Drawing.Point(8, 304);
			this.groupBox2.Name = "groupBox2";
			this.groupBox2.Size = new System.Drawing.Size(568, 112);
			this.groupBox2.TabIndex = 1;
			this.groupBox2.TabStop = false;
			this.groupBox2.Text = "Options";
			// 
			// browseBtn
			// 
			this.browseBtn.Location = new System.Drawing.Point(536, 79);
			this.browseBtn.Name = "browseBtn";
			this.browseBtn.Size = new System.Drawing.Size(24, 23);
			this.browseBtn.TabIndex = 6;
			this.browseBtn.Text = "...";
			this.browseBtn.Click += new System.EventHandler(this.browseBtn_Click);
			// 
			// locationTB
			// 
			this.locationTB.Location = new System.Drawing.Point(168, 80);
			this.locationTB.Name = "locationTB";
			this.locationTB.Size = new System.Drawing.Size(344, 20);
			this.locationTB.TabIndex = 5;
			this.locationTB.Text = "";
			// 
			// ignoreFilesCB
			// 
			this.ignoreFilesCB.Location = new System.Drawing.Point(16, 24);
			this.ignoreFilesCB.Name = "ignoreFilesCB";
			this.ignoreFilesCB.Size = new System.Drawing.Size(96, 20);
			this.ignoreFilesCB.TabIndex = 0;
			this.ignoreFilesCB.Text = "Igno&re Files";
			// 
			// ignoreFoldersCB
			// 
			this.ignoreFoldersCB.Location = new System.Drawing.Point(120, 24);
			this.ignoreFoldersCB.Name = "ignoreFoldersCB";
			this.ignoreFoldersCB.Size = new System.Drawing.Size(104, 20);
			this.ignoreFoldersCB.TabIndex = 1;
			this.ignoreFoldersCB.Text = "Ignor&e Folders";
			// 
			// prefixNamesCB
			// 
			this.prefixNamesCB.Location = new System.Drawing.Point(232, 24);
			this.prefixNamesCB.Name = "prefixNamesCB";
			this.prefixNamesCB.Size = new System.Drawing.Size(224, 20);
			this.prefixNamesCB.TabIndex = 2;
			this.prefixNamesCB.Text = "&Prefix new shortcuts with \"Shortcut to \"";
			// 
			// createInSameLocationRB
			// 
			this.createInSameLocationRB.Location = new System.Drawing.Point(16, 56);
			this.createInSameLocationRB.Name = "createInSameLocationRB";
			this.createInSameLocationRB.Size = new System.Drawing.Size(264, 20);
			this.createInSameLocationRB.TabIndex = 3;
			this.createInSameLocationRB.Text = "Create shortcuts in s&ame location as file/folder";
			this.createInSameLocationRB.CheckedChanged += new System.EventHandler(this.createInSameLocationRB_CheckedChanged);
			// 
			// createInSpecificLocationRB
			// 
			this.createInSpecificLocationRB.Location = new System.Drawing.Point(16, 80);
			this.createInSpecificLocationRB.Name = "createInSpecificLocationRB";
			this.createInSpecificLocationRB.Size = new System.Drawing.Size(144, 20);
			this.createInSpecificLocationRB.TabIndex = 4;
			this.createInSpecificLocationRB.Text = "&Create shortcuts here:";
			this.createInSpecificLocationRB.CheckedChanged += new System.EventHandler(this.createInSpecificLocationRB_CheckedChanged);
			// 
			// infoProvider1
			// 
			this.infoProvider1.BlinkStyle = System.Windows.Forms.ErrorBlinkStyle.NeverBlink;
			this.infoProvider1.ContainerControl = this;
			this.infoProvider1.Icon = ((System.Drawing.Icon)(resources.GetObject("infoProvider1.Icon")));
			// 
			// ShortcutsActionDlg
			// 
			this.AcceptButton = this.okBtn;
			this.AutoScaleBaseSize = new System.Drawing.Size(5, 13);
			this.CancelButton = this.cancelBtn;
			this.ClientSize = new System.Drawing.Size(584, 457);
			this.Controls.AddRange(new System.Windows.Forms.Control[] {
																		   this.groupBox2,
																		   this.cancelBtn,
																		   this.okBtn,
																		   this.helpBtn,
																		   this.groupBox1});
			this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog;
			this.MaximizeBox = false;
			this.MinimizeBox = false;
			this.Name = "ShortcutsActionDlg";
			this.ShowInTaskbar = false;
			this.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent;
			this.Text = "Create Shortcuts to Files";
			this.Load += new System.EventHandler(this.ShortcutsActionDlg_Load);
			this.HelpRequested += new System.Windows.Forms.HelpEventHandler(this.ShortcutsActionDlg_HelpRequested);
			this.groupBox1.ResumeLayout(false);
			this.groupBox2.ResumeLayout(false);
			this.ResumeLayout(false);
		}
		#endregion Windows Form Designer generated code

		#region Public methods

		/// <summary>
		/// Method called to transfer data into the dialog box.
		/// </summary>
		/// <param name="action"> The action to edit. </param>
		/// <param name="services"> Interface for accessing module configuration 
		/// services supplied by DataBatcher. </param>
		public void SetData(ShortcutsAction action,
			IModuleConfigServices services)
		{
			m_inAction = action;
			m_services = services;

			// Edit a clone so that changes in the list control leave the incoming action untouched
			// until OK builds a new action. Clearing Modified makes the copy start out as
			// unedited.
			FileSet fileSetCopy = m_inAction.SourceFileSet.Clone();
			fileSetCopy.Modified = false;
			sourceFileSetUC.UseFileSet(fileSetCopy);
			// The designer leaves the container null. Setting it here lets the control call
			// OnItemsListEnter and OnItemsListLeave on this dialog.
			sourceFileSetUC.FileSetControlContainer = this;
			sourceFileSetUC.MessageBoxCaption = "Files and Folders Module";
		}

		/// <summary>
		/// Method called to transfer data out of the dialog box.
		/// </summary>
		/// <param name="action"> The action that results from the user's edits. </param>
		public void GetData(out ShortcutsAction action)
		{
			// m_outAction is set only in okBtn_Click, so this yields null unless OK was clicked.
			action = m_outAction;
		}

		#endregion Public methods

		#region Event handlers

		private void ShortcutsActionDlg_Load(object sender, System.EventArgs e)
		{
			// If SetData was not called, the controls keep their designer defaults with no radio
			// button checked.
			if (m_inAction == null)
				return;

			// Setting Checked raises CheckedChanged, which sets the enabled state of the file
			// list. The other radio button in the same group is cleared automatically.
			if (m_inAction.SourceIncomingFileSet)
				incomingFileSetRB.Checked = true;
			else
				sourceFilesRB.Checked = true;

			ignoreFilesCB.Checked = m_inAction.IgnoreFiles;
			ignoreFoldersCB.Checked = m_inAction.IgnoreFolders;
			prefixNamesCB.Checked = m_inAction.PrefixShortcutNames;

			// As above, this also enables or disables the location box and the browse button.
			if (m_inAction.CreateInSameLocation)
				createInSameLocationRB.Checked = true;
			else
				createInSpecificLocationRB.Checked = true;

			// The stored location is loaded even when "same location" is chosen. The box is
			// disabled, but OK writes its value back unchanged.
			locationTB.Text = m_inAction.ShortcutLocation;

			// Use an ErrorProvider control to implement an info control that the user can 
			// roll the mouse over to find out more information about the folder.
			infoProvider1.SetError(locationTB, "If the folder name starts with %My Documents% or %Desktop%, then it will be resolved to the corresponding physical folder at run-time.\r\nIf the folder name is relative, it will be taken as being relative to the job's Work Folder.");
		}

		private void okBtn_Click(object sender, System.EventArgs e)
		{
			// Set up an action object with the contents of the dialog box
			m_outAction = new ShortcutsAction();
			
			m_outAction.SourceIncomingFileSet = incomingFileSetRB.Checked;
			// This is the control's file set, the clone made in SetData, not the input action's
			// set.
			m_outAction.SourceFileSet = sourceFileSetUC.FileSet;

			m_outAction.IgnoreFiles = ignoreFilesCB.Checked;
			m_outAction.IgnoreFolders = ignoreFoldersCB.Checked;
			m_outAction.PrefixShortcutNames = prefixNamesCB.Checked;
			m_outAction.CreateInSameLocation = createInSameLocationRB.Checked;
			m_outAction.ShortcutLocation = locationTB.Text;
		}

		private void helpBtn_Click(object sender, System.EventArgs e)
		{
			m_services.ShowBuiltInHelpPage(
				"FilesAndFoldersModule_ShortcutsActionDlg");
		}

		private void ShortcutsActionDlg_HelpRequested(object sender,
			System.Windows.Forms.HelpEventArgs hlpevent)
		{
			// We know the user has pressed F1 because that's the only help topic we provide.
			hlpevent.Handled = true;
			// F1 goes through the Help button's handler, so both open the same help page.
			InvokeOnClick(helpBtn, new EventArgs());
		}

		private void incomingFileSetRB_CheckedChanged(object sender, System.EventArgs e)
		{
			OnSourceTypeChanged();
		}

		private void sourceFilesRB_CheckedChanged(object sender, System.EventArgs e)
		{
			OnSourceTypeChanged();
		}

		private void OnSourceTypeChanged()
		{
			// The file list can be edited only when "These files" is selected.
			sourceFileSetUC.Enabled = sourceFilesRB.Checked;
		}

		private void createInSameLocationRB_CheckedChanged(object sender, System.EventArgs e)
		{
			OnLocationOptionChanged();
		}

		private void createInSpecificLocationRB_CheckedChanged(object sender, System.EventArgs e)
		{
			OnLocationOptionChanged();
		}

		private void OnLocationOptionChanged()
		{
			// The folder box and the browse button are usable only for a specific location.
			locationTB.Enabled = createInSpecificLocationRB.Checked;
			browseBtn.Enabled = createInSpecificLocationRB.Checked;
		}

		/// <summary>
		/// Let the user browse for the folder in which to create shortcuts.
		/// </summary>
		private void browseBtn_Click(object sender, System.EventArgs e)
		{
			string folderPathname = "";
			
			FolderBrowserDialog folderBrowserDialog = null;

			try
			{
				folderBrowserDialog = new System.Windows.Forms.FolderBrowserDialog();
				folderBrowserDialog.Description = 
					"Specify the folder in which shortcuts will be created";

				try
				{
					// Reading the current directory can throw. The drive root is used as a
					// fallback starting folder.
					folderBrowserDialog.SelectedPath = 
						Environment.CurrentDirectory;
				}
				catch 
				{
					folderBrowserDialog.SelectedPath = "C:\\";
				}

				// Run the folder selection dialog box.
				DialogResult dialogResult = 
					folderBrowserDialog.ShowDialog(this);

				if (dialogResult == DialogResult.Cancel)
					return;

				folderPathname = folderBrowserDialog.SelectedPath;

				// An empty selection leaves the existing location text as it was.
				if ((folderPathname == null) || (folderPathname.Length == 0))
					return;

				// Put the chosen folder into the location text box.
				locationTB.Text = folderPathname;

				// Moving the current directory makes the next browse start in the chosen folder. A
				// failure here is ignored.
				try
				{
					// Make the chosen folder the current directory.
					Environment.CurrentDirectory = folderPathname;
				}
				catch {}
			}
			catch
			{
			}
			finally
			{
				// Runs on every exit path, including the early returns after Cancel or an empty
				// path.
				if (folderBrowserDialog != null)
					folderBrowserDialog.Dispose();
			}
		}

		#endregion Event handlers

		#region Implementation of IFileSetControlContainer

		/// <summary>
		/// Called by a FileSetUC running in the container when the items list control gets the
		/// input focus.  This deregisters the Accept button for the dialog box.
		/// </summary>
		void IFileSetControlContainer.OnItemsListEnter()
		{
			// While the items list has focus, pressing Enter must not close the dialog through the
			// OK button.
			AcceptButton = null;
		}

		/// <summary>
		/// Called by a FileSetUC running in the container when the items list control loses the
		/// input focus.  This restores the Accept button for the dialog box.
		/// </summary>
		void IFileSetControlContainer.OnItemsListLeave()
		{
			// Restores Enter as OK once focus leaves the items list.
			AcceptButton = okBtn;
		}

		/// <summary>
		/// Called by a FileSetUC running in the container after it invokes the extended Open File dialog box
		/// in response to the user's request to add one or more file pathnames to the file set.  This requests
		/// the container to perform any additional processing using the dialog box.
		/// </summary>
		/// <param name="openFileDialog"> A reference to the Open File dialog box object after it has been
		/// OK'ed by the user. </param>
		/// <returns> Returns true normally, or false if the container wants to cancel the rest of the processing. </returns>
		bool IFileSetControlContainer.OnAddFiles(OpenFileDialog openFileDialog)
		{
			// Returning true lets the FileSetUC go on adding the chosen files.
			return true;
		}

		/// <summary>
		/// Called by a FileSetUC running in the container after it invokes the Folder Browser dialog box
		/// in response to the user's request to add a folder pathname to the file set.  This requests
		/// the container to perform any additional processing using the dialog box.
		/// </summary>
		/// <param name="folderBrowserDialog"> A reference to the Folder Browser dialog box object after it has been
		/// OK'ed by the user. </param>
		/// <returns> Returns true normally, or false if the container wants to cancel the rest of the processing. </returns>
		bool IFileSetControlContainer.OnAddFolder(FolderBrowserDialog folderBrowserDialog)
		{
			return true;
		}

		#endregion Implementation of IFileSetControlContainer
	}
}
