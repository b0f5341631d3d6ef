/*
 * Provides a modal dialog that edits a copy step: source files, destination folder and overwrite
 * rule. SetData must run before the form is shown, because the Load handler copies the stored
 * action's settings into the controls. Clicking OK builds a new CopyAction from the controls, and
 * GetData returns it afterwards. The two source radio buttons turn the file list on and off. While
 * the list has focus, the form, as the list's container, takes away the default OK button.
 */
using System;
using System.Drawing;
using System.ComponentModel;
using System.Windows.Forms;
using System.IO;

using Callerel.DataBatcherModuleItf;

namespace Callerel.FilesAndFolders
{
	/// <summary>
	/// Implements IFileSetControlContainer so that sourceFileSetUC can call back into this form
	/// when the list gains or loses focus and when files or folders are added.
	/// </summary>
	internal class CopyActionDlg : System.Windows.Forms.Form, Callerel.DataBatcherModuleItf.IFileSetControlContainer
	{
        /// <summary>
        /// The action passed to SetData; this dialog only reads it and never writes back to it.
        /// </summary>
        private CopyAction m_inAction;
        /// <summary>
        /// Used only by the Help handlers, so it must be set by SetData before Help is pressed.
        /// </summary>
        private IModuleConfigServices m_services;
        /// <summary>
        /// Stays null until okBtn_Click assigns it, which lets GetData tell a confirmed dialog from
        /// a cancelled one.
        /// </summary>
        private CopyAction m_outAction;
		private System.Windows.Forms.Button cancelBtn;
		private System.Windows.Forms.Button okBtn;
		private System.Windows.Forms.Button helpBtn;
		private System.Windows.Forms.GroupBox groupBox2;
		private System.Windows.Forms.GroupBox groupBox3;
		private System.Windows.Forms.GroupBox groupBox4;
		private System.Windows.Forms.RadioButton overwriteAlwaysRB;
		private System.Windows.Forms.RadioButton overwriteNeverRB;
		private System.Windows.Forms.RadioButton incomingFileSetRB;
		private System.Windows.Forms.Button browseDestinationBtn;
		private System.Windows.Forms.RadioButton overwriteIfLaterRB;
		private System.Windows.Forms.RadioButton sourceFilesRB;
		private System.Windows.Forms.Label label1;
		private System.Windows.Forms.TextBox destinationPathTB;
		/// <summary>
		/// Although it is an ErrorProvider, Load uses it to show a steady informational icon and
		/// tooltip beside the destination box, not a validation error.
		/// </summary>
		private System.Windows.Forms.ErrorProvider infoProvider1;
        private Callerel.DataBatcherModuleItf.FileSetUC sourceFileSetUC;
        private System.Windows.Forms.Label label2;
        /// <summary>
		/// Required designer variable.
		/// </summary>
		private System.ComponentModel.Container components = null;


        /// <summary>
        /// All three m_ fields stay null here; the dialog has no data until SetData is called.
        /// </summary>
        public CopyActionDlg()
		{
			//
			// Required for Windows Form Designer support
			//
			InitializeComponent();
        }


        /// <summary>
        /// Clean up any resources being used.
        /// </summary>
        protected override void Dispose(bool disposing)
        {
            if (disposing)
            {
                if (components != null)
                {
                    components.Dispose();
                }
            }
            base.Dispose(disposing);
        }

        #region Windows Form Designer generated code
        /// <summary>
        /// Required method for Designer support - do not modify
        /// the contents of this method with the code editor.
        /// </summary>
        private void InitializeComponent()
        {
            System.Resources.ResourceManager resources = new System.Resources.ResourceManager(typeof(CopyActionDlg));
            this.groupBox3 = new System.Windows.Forms.GroupBox();
            this.label1 = new System.Windows.Forms.Label();
            this.browseDestinationBtn = new System.Windows.Forms.Button();
            this.destinationPathTB = new System.Windows.Forms.TextBox();
            this.groupBox4 = new System.Windows.Forms.GroupBox();
            this.overwriteAlwaysRB = new System.Windows.Forms.RadioButton();
            this.overwriteNeverRB = new System.Windows.Forms.RadioButton();
            this.overwriteIfLaterRB = new System.Windows.Forms.RadioButton();
            this.groupBox2 = new System.Windows.Forms.GroupBox();
            this.label2 = new System.Windows.Forms.Label();
            this.sourceFileSetUC = new Callerel.DataBatcherModuleItf.FileSetUC();
            this.incomingFileSetRB = new System.Windows.Forms.RadioButton();
            this.sourceFilesRB = new System.Windows.Forms.RadioButton();
            this.cancelBtn = new System.Windows.Forms.Button();
            this.okBtn = new System.Windows.Forms.Button();
            this.helpBtn = new System.Windows.Forms.Button();
            this.infoProvider1 = new System.Windows.Forms.ErrorProvider();
            this.groupBox3.SuspendLayout();
            this.groupBox4.SuspendLayout();
            this.groupBox2.SuspendLayout();
            this.SuspendLayout();
            // 
            // groupBox3
            // 
            this.groupBox3.Controls.Add(this.label1);
            this.groupBox3.Controls.Add(this.browseDestinationBtn);
            this.groupBox3.Controls.Add(this.destinationPathTB);
            this.groupBox3.Controls.Add(this.groupBox4);
            this.groupBox3.Location = new System.Drawing.Point(8, 304);
            this.groupBox3.Name = "groupBox3";
            this.groupBox3.Size = new System.Drawing.Size(568, 120);
            this.groupBox3.TabIndex = 1;
            this.groupBox3.TabStop = false;
            this.groupBox3.Text = "Destination Folder";
            // 
            // label1
            // 
            this.label1.Location = new System.Drawing.Point(16, 20);
            this.label1.Name = "label1";
            this.label1.Size = new System.Drawing.Size(32, 20);
            this.label1.TabIndex = 0;
            this.label1.Text = "&Path:";
            this.label1.TextAlign = System.Drawing.ContentAlignment.MiddleLeft;
            // 
            // browseDestinationBtn
            // 
            this.browseDestinationBtn.Location = new System.Drawing.Point(536, 19);
            this.browseDestinationBtn.Name = "browseDestinationBtn";
            this.browseDestinationBtn.Size = new System.Drawing.Size(24, 23);
            this.browseDestinationBtn.TabIndex = 2;
            this.browseDestinationBtn.Text = "...";
            this.browseDestinationBtn.Click += new System.EventHandler(this.browseDestinationBtn_Click);
            // 
            // destinationPathTB
            // 
            this.destinationPathTB.Location = new System.Drawing.Point(56, 20);
            this.destinationPathTB.Name = "destinationPathTB";
            this.destinationPathTB.Size = new System.Drawing.Size(456, 20);
            this.destinationPathTB.TabIndex = 1;
            this.destinationPathTB.Text = "";
            // 
            // groupBox4
            // 
            this.groupBox4.Controls.Add(this.overwriteAlwaysRB);
            this.groupBox4.Controls.Add(this.overwriteNeverRB);
            this.groupBox4.Controls.Add(this.overwriteIfLaterRB);
            this.groupBox4.Location = new System.Drawing.Point(16, 56);
            this.groupBox4.Name = "groupBox4";
            this.groupBox4.Size = new System.Drawing.Size(344, 52);
            this.groupBox4.TabIndex = 3;
            this.groupBox4.TabStop = false;
            this.groupBox4.Text = "If a destination file exists, overwrite it:";
            // 
            // overwriteAlwaysRB
            // 
            this.overwriteAlwaysRB.Location = new System.Drawing.Point(16, 24);
            this.overwriteAlwaysRB.Name = "overwriteAlwaysRB";
            this.overwriteAlwaysRB.Size = new System.Drawing.Size(64, 20);
            this.overwriteAlwaysRB.TabIndex = 0;
            this.overwriteAlwaysRB.Text = "Al&ways";
            // 
            // overwriteNeverRB
            // 
            this.overwriteNeverRB.Location = new System.Drawing.Point(88, 24);
            this.overwriteNeverRB.Name = "overwriteNeverRB";
            this.overwriteNeverRB.Size = new System.Drawing.Size(56, 20);
            this.overwriteNeverRB.TabIndex = 1;
            this.overwriteNeverRB.Text = "Ne&ver";
            // 
            // overwriteIfLaterRB
            // 
            this.overwriteIfLaterRB.Location = new System.Drawing.Point(152, 24);
            this.overwriteIfLaterRB.Name = "overwriteIfLaterRB";
            this.overwriteIfLaterRB.Size = new System.Drawing.Size(184, 20);
            this.overwriteIfLaterRB.TabIndex = 2;
            this.overwriteIfLaterRB.Text = "If the source file is more re&cent";
            // 
            // groupBox2
            // 
            this.groupBox2.Controls.Add(this.label2);
            this.groupBox2.Controls.Add(this.sourceFileSetUC);
            this.groupBox2.Controls.Add(this.incomingFileSetRB);
            this.groupBox2.Controls.Add(this.sourceFilesRB);
            this.groupBox2.Location = new System.Drawing.Point(8, 8);
            this.groupBox2.Name = "groupBox2";
            this.groupBox2.Size = new System.Drawing.Size(568, 288);
            this.groupBox2.TabIndex = 0;
            this.groupBox2.TabStop = false;
            this.groupBox2.Text = "Source Files";
            // 
            // label2
            // 
            this.label2.Location = new System.Drawing.Point(16, 248);
            this.label2.Name = "label2";
            this.label2.Size = new System.Drawing.Size(544, 32);
            this.label2.TabIndex = 3;
            this.label2.Text = "A folder pathname\'s \'Include Subfolders\' setting dictates whether its subfolders " +
                "are also copied.  \'Include Subfolders\' is ignored for files and wildcard specif" +
                "ications.";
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
            // cancelBtn
            // 
            this.cancelBtn.DialogResult = System.Windows.Forms.DialogResult.Cancel;
            this.cancelBtn.Location = new System.Drawing.Point(408, 432);
            this.cancelBtn.Name = "cancelBtn";
            this.cancelBtn.Size = new System.Drawing.Size(80, 24);
            this.cancelBtn.TabIndex = 3;
            this.cancelBtn.Text = "Cancel";
            // 
            // okBtn
            // 
            this.okBtn.DialogResult = System.Windows.Forms.DialogResult.OK;
            this.okBtn.Location = new System.Drawing.Point(320, 432);
            this.okBtn.Name = "okBtn";
            this.okBtn.Size = new System.Drawing.Size(80, 24);
            this.okBtn.TabIndex = 2;
            this.okBtn.Text = "OK";
            this.okBtn.Click += new System.EventHandler(this.okBtn_Click);
            // 
            // helpBtn
            // 
            this.helpBtn.Location = new System.Drawing.Point(496, 432);
            this.helpBtn.Name = "helpBtn";
            this.helpBtn.Size = new System.Drawing.Size(80, 24);
            this.helpBtn.TabIndex = 4;
            this.helpBtn.Text = "Help";
            this.helpBtn.Click += new System.EventHandler(this.helpBtn_Click);
            // 
            // infoProvider1
            // 
            this.infoProvider1.BlinkStyle = System.Windows.Forms.ErrorBlinkStyle.NeverBlink;
            this.infoProvider1.ContainerControl = this;
            this.infoProvider1.Icon = ((System.Drawing.Icon)(resources.GetObject("infoProvider1.Icon")));
            // 
            // CopyActionDlg
            // 
            this.AcceptButton = this.okBtn;
            this.AutoScaleBaseSize = new System.Drawing.Size(5, 13);
            this.CancelButton = this.cancelBtn;
            this.ClientSize = new System.Drawing.Size(586, 465);
            this.Controls.Add(this.cancelBtn);
            this.Controls.Add(this.okBtn);
            this.Controls.Add(this.helpBtn);
            this.Controls.Add(this.groupBox2);
            this.Controls.Add(this.groupBox3);
            this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog;
            this.MaximizeBox = false;
            this.MinimizeBox = false;
            this.Name = "CopyActionDlg";
            this.ShowInTaskbar = false;
            this.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent;
            this.Text = "Copy Files";
            this.Load += new System.EventHandler(this.CopyActionDlg_Load);
            this.HelpRequested += new System.Windows.Forms.HelpEventHandler(this.CopyActionDlg_HelpRequested);
            this.groupBox3.ResumeLayout(false);
            this.groupBox4.ResumeLayout(false);
            this.groupBox2.ResumeLayout(false);
            this.ResumeLayout(false);

        }
		#endregion


        /// <summary>
        /// Call this before ShowDialog; the Load handler reads m_inAction when the form is first
        /// shown.
        /// </summary>
        public void SetData(CopyAction action, IModuleConfigServices services)
        {
            m_inAction = action;
            m_services = services;

            // The set is cloned so that edits made in the list stay off the caller's action; they
            // reach a result only through the new action built when OK is clicked.
            FileSet fileSet = m_inAction.SourceFileSet.Clone();
            // Cleared so the list control starts from an unmodified state, even though the clone
            // was just made.
            fileSet.Modified = false;
            sourceFileSetUC.UseFileSet ( fileSet );
            // Registers this form for the list's Enter/Leave and add callbacks below.
            sourceFileSetUC.FileSetControlContainer = this;
            // Replaces the caption set by the designer, so the list's message boxes use this
            // module's title.
            sourceFileSetUC.MessageBoxCaption = "Files and Folders Module";
        }


        /// <summary>
        /// Gives null unless OK was clicked, since the result is created only in okBtn_Click.
        /// </summary>
        public void GetData(out CopyAction action)
        {
            action = m_outAction;
        }


        private void CopyActionDlg_Load(object sender, System.EventArgs e)
        {
            // SetData must be called before the form loads; otherwise no radio button is set and
            // the fields stay blank.
            if (m_inAction == null)
                return;

            // Checking either button fires its CheckedChanged event, which enables or disables the
            // file list to match the source choice.
            if (m_inAction.SourceIncomingFileSet)
                incomingFileSetRB.Checked = true;
            else
                sourceFilesRB.Checked = true;

            destinationPathTB.Text = m_inAction.DestinationFolderPath;

            // Passing non-empty text makes the provider show its icon, with this text as the
            // tooltip; the text stays for the dialog's lifetime.
            infoProvider1.SetError(destinationPathTB, "If the folder name starts with %My Documents% or %Desktop%, then it will be resolved to the corresponding physical folder at run-time.\r\nIf the folder name is relative, it will be taken as being relative to the job's Work Folder.");

            switch (m_inAction.OverwriteMode)
            {
            case OverwriteMode.Never:
                overwriteNeverRB.Checked = true;
                break;

            case OverwriteMode.IfLater:
                overwriteIfLaterRB.Checked = true;
                break;

            case OverwriteMode.Always:
            // Any unrecognised mode is shown as Always.
            default:
                overwriteAlwaysRB.Checked = true;
                break;
            }
        }


        private void okBtn_Click(object sender, System.EventArgs e)
        {
            // A new object is built on each OK click, so GetData returns the values from the most
            // recent click.
            m_outAction = new CopyAction();
            // The file list below is saved even when incoming files are chosen, so a list entered
            // earlier is kept for later use.
            m_outAction.SourceIncomingFileSet = incomingFileSetRB.Checked;
            m_outAction.SourceFileSet = sourceFileSetUC.FileSet;
            m_outAction.DestinationFolderPath = destinationPathTB.Text;
            // Any state other than Always or Never, including no button checked, is saved as
            // IfLater.
            if (overwriteAlwaysRB.Checked)
                m_outAction.OverwriteMode = OverwriteMode.Always;
            else if (overwriteNeverRB.Checked)
                m_outAction.OverwriteMode = OverwriteMode.Never;
            else
                m_outAction.OverwriteMode = OverwriteMode.IfLater;
        }


        private void helpBtn_Click(object sender, System.EventArgs e)
        {
            // The page key is the same for the Help button and for F1, since F1 is routed through
            // this handler.
            m_services.ShowBuiltInHelpPage("FilesAndFoldersModule_CopyActionDlg");
        }


        private void CopyActionDlg_HelpRequested(object sender, System.Windows.Forms.HelpEventArgs hlpevent)
        {
            // Marks the request handled so it stops here and shows the same page as the Help
            // button.
            hlpevent.Handled = true;
            // InvokeOnClick raises helpBtn's Click event, which runs helpBtn_Click.
            this.InvokeOnClick(helpBtn, new EventArgs());
        }


        private void browseDestinationBtn_Click(object sender, System.EventArgs e)
        {
            FolderBrowserDialog browserDialog = null;
            try
            {
                browserDialog = new FolderBrowserDialog();
                browserDialog.Description = "Specify the folder into which the source files will be copied";
                // Falls back to the drive root if the current directory cannot be read or used as
                // the starting path.
                try { browserDialog.SelectedPath = System.Environment.CurrentDirectory; }
                catch { browserDialog.SelectedPath = @"C:\"; }
                // Passing this form as owner keeps the browser modal over the dialog.
                DialogResult dResult = browserDialog.ShowDialog(this);
                if (dResult == DialogResult.Cancel)
                    return;

                // Any result other than Cancel copies the chosen path into the text box, replacing
                // what was typed there.
                destinationPathTB.Text = browserDialog.SelectedPath;
            }
            catch
            {}
            finally
            {
                // The dialog is disposed on every path, including Cancel and errors that the empty
                // catch swallows.
                if (browserDialog != null)
                    browserDialog.Dispose();
            }
        }


        private void incomingFileSetRB_CheckedChanged(object sender, System.EventArgs e)
        {
	        // Both buttons call this because one button unchecking fires as well as the other
	        // checking.
	        OnSourceTypeChanged();	
        }


        private void sourceFilesRB_CheckedChanged(object sender, System.EventArgs e)
        {
	        OnSourceTypeChanged();	
        }


        private void OnSourceTypeChanged()
        {
            // Disabling the list leaves its contents in place, and okBtn_Click still stores them.
            sourceFileSetUC.Enabled = sourceFilesRB.Checked;
        }


		#region IFileSetControlContainer Members

        void IFileSetControlContainer.OnItemsListEnter()
        {
            // Without this, pressing Enter in the list would trigger OK and close the dialog;
            // OnItemsListLeave restores it.
            AcceptButton = null;
        }


        void IFileSetControlContainer.OnItemsListLeave()
        {
            AcceptButton = okBtn;
        }


        /// <summary>
        /// Returns true without looking at the dialog; the folder callback below does the same.
        /// </summary>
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
