/*
 * Edits one attribute-changing action in a modal dialog: which files it takes, whether it changes
 * files or folders, and what it does to the read-only, archive, system and hidden attributes. The
 * caller must call SetData first, which hands the file list a clone of the action's file set; the
 * Load handler then copies the rest of the action into the controls. OK builds a new
 * AttributesAction from the controls, and the caller reads it through GetData after ShowDialog
 * returns OK. Each attribute is stored as an int that maps to a three-state check box.
 */
using System;
using System.Drawing;
using System.ComponentModel;
using System.Windows.Forms;

using Callerel.DataBatcherModuleItf;

namespace Callerel.FilesAndFolders
{
	internal class AttributesActionDlg : System.Windows.Forms.Form, Callerel.DataBatcherModuleItf.IFileSetControlContainer
	{
        /// <summary>
        /// The action passed to SetData; it's only read, in the Load handler, to fill the controls.
        /// </summary>
        private AttributesAction m_inAction;
        private IModuleConfigServices m_services;
        /// <summary>
        /// Built by okBtn_Click from the controls; stays null if the dialog is cancelled.
        /// </summary>
        private AttributesAction m_outAction;
		private System.Windows.Forms.Button cancelBtn;
		private System.Windows.Forms.Button okBtn;
		private System.Windows.Forms.Button helpBtn;
		private System.Windows.Forms.GroupBox groupBox2;
		private System.Windows.Forms.RadioButton incomingFileSetRB;
		private System.Windows.Forms.RadioButton sourceFilesRB;
        private Callerel.DataBatcherModuleItf.FileSetUC sourceFileSetUC;
        private System.Windows.Forms.Label label2;
        private System.Windows.Forms.GroupBox groupBox3;
        private System.Windows.Forms.RadioButton filesRB;
        private System.Windows.Forms.RadioButton foldersRB;
        private System.Windows.Forms.CheckBox readOnlyCB;
        private System.Windows.Forms.CheckBox archiveCB;
        private System.Windows.Forms.CheckBox systemCB;
        private System.Windows.Forms.CheckBox hiddenCB;
        private System.Windows.Forms.Label label3;
        /// <summary>
		/// Required designer variable.
		/// </summary>
		private System.ComponentModel.Container components = null;


        public AttributesActionDlg()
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
            // The designer's component container is disposed only on an explicit Dispose, not from
            // a finalizer; base.Dispose then releases the form and its child controls.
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
            this.groupBox2 = new System.Windows.Forms.GroupBox();
            this.label2 = new System.Windows.Forms.Label();
            this.sourceFileSetUC = new Callerel.DataBatcherModuleItf.FileSetUC();
            this.incomingFileSetRB = new System.Windows.Forms.RadioButton();
            this.sourceFilesRB = new System.Windows.Forms.RadioButton();
            this.groupBox3 = new System.Windows.Forms.GroupBox();
            this.filesRB = new System.Windows.Forms.RadioButton();
            this.foldersRB = new System.Windows.Forms.RadioButton();
            this.readOnlyCB = new System.Windows.Forms.CheckBox();
            this.archiveCB = new System.Windows.Forms.CheckBox();
            this.systemCB = new System.Windows.Forms.CheckBox();
            this.hiddenCB = new System.Windows.Forms.CheckBox();
            this.label3 = new System.Windows.Forms.Label();
            this.cancelBtn = new System.Windows.Forms.Button();
            this.okBtn = new System.Windows.Forms.Button();
            this.helpBtn = new System.Windows.Forms.Button();
            this.groupBox2.SuspendLayout();
            this.groupBox3.SuspendLayout();
            this.SuspendLayout();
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
            this.groupBox2.Text = "Files to change the attributes of";
            // 
            // label2
            // 
            this.label2.Location = new System.Drawing.Point(16, 248);
            this.label2.Name = "label2";
            this.label2.Size = new System.Drawing.Size(544, 32);
            this.label2.TabIndex = 3;
            this.label2.Text = "A folder pathname\'s \'Include Subfolders\' setting dictates whether its subfolders are also changed.  " +
                "A wildcard specification\'s \'Include Subfolders\' setting dictates whether subfolders are also searched.";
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
            // groupBox3
            // 
            this.groupBox3.Controls.Add(this.filesRB);
            this.groupBox3.Controls.Add(this.foldersRB);
            this.groupBox3.Controls.Add(this.readOnlyCB);
            this.groupBox3.Controls.Add(this.archiveCB);
            this.groupBox3.Controls.Add(this.systemCB);
            this.groupBox3.Controls.Add(this.hiddenCB);
            this.groupBox3.Controls.Add(this.label3);
            this.groupBox3.Location = new System.Drawing.Point(8, 304);
            this.groupBox3.Name = "groupBox3";
            this.groupBox3.Size = new System.Drawing.Size(568, 96);
            this.groupBox3.TabIndex = 1;
            this.groupBox3.TabStop = false;
            this.groupBox3.Text = "Options";
            // 
            // filesRB
            // 
            this.filesRB.Location = new System.Drawing.Point(16, 20);
            this.filesRB.Name = "filesRB";
            this.filesRB.Size = new System.Drawing.Size(192, 20);
            this.filesRB.TabIndex = 0;
            this.filesRB.Text = "Change the attributes of &files";
            // 
            // foldersRB
            // 
            this.foldersRB.Location = new System.Drawing.Point(216, 20);
            this.foldersRB.Name = "foldersRB";
            this.foldersRB.Size = new System.Drawing.Size(208, 20);
            this.foldersRB.TabIndex = 1;
            this.foldersRB.Text = "Change the attributes of f&olders";
            // 
            // readOnlyCB
            // 
            this.readOnlyCB.Location = new System.Drawing.Point(16, 44);
            this.readOnlyCB.Name = "readOnlyCB";
            this.readOnlyCB.Size = new System.Drawing.Size(88, 20);
            this.readOnlyCB.TabIndex = 2;
            this.readOnlyCB.Text = "&Read-only";
            this.readOnlyCB.ThreeState = true;
            // 
            // archiveCB
            // 
            this.archiveCB.Location = new System.Drawing.Point(112, 44);
            this.archiveCB.Name = "archiveCB";
            this.archiveCB.Size = new System.Drawing.Size(80, 20);
            this.archiveCB.TabIndex = 3;
            this.archiveCB.Text = "&Archive";
            this.archiveCB.ThreeState = true;
            // 
            // systemCB
            // 
            this.systemCB.Location = new System.Drawing.Point(200, 44);
            this.systemCB.Name = "systemCB";
            this.systemCB.Size = new System.Drawing.Size(80, 20);
            this.systemCB.TabIndex = 4;
            this.systemCB.Text = "S&ystem";
            this.systemCB.ThreeState = true;
            // 
            // hiddenCB
            // 
            this.hiddenCB.Location = new System.Drawing.Point(288, 44);
            this.hiddenCB.Name = "hiddenCB";
            this.hiddenCB.Size = new System.Drawing.Size(80, 20);
            this.hiddenCB.TabIndex = 5;
            this.hiddenCB.Text = "H&idden";
            this.hiddenCB.ThreeState = true;
            // 
            // label3
            // 
            this.label3.Location = new System.Drawing.Point(16, 68);
            this.label3.Name = "label3";
            this.label3.Size = new System.Drawing.Size(544, 20);
            this.label3.TabIndex = 6;
            this.label3.Text = "A tick sets the attribute, a blank clears it, and a grey tick leaves it as it is.";
            // 
            // cancelBtn
            // 
            this.cancelBtn.DialogResult = System.Windows.Forms.DialogResult.Cancel;
            this.cancelBtn.Location = new System.Drawing.Point(408, 408);
            this.cancelBtn.Name = "cancelBtn";
            this.cancelBtn.Size = new System.Drawing.Size(80, 24);
            this.cancelBtn.TabIndex = 2;
            this.cancelBtn.Text = "Cancel";
            // 
            // okBtn
            // 
            this.okBtn.DialogResult = System.Windows.Forms.DialogResult.OK;
            this.okBtn.Location = new System.Drawing.Point(320, 408);
            this.okBtn.Name = "okBtn";
            this.okBtn.Size = new System.Drawing.Size(80, 24);
            this.okBtn.TabIndex = 1;
            this.okBtn.Text = "OK";
            this.okBtn.Click += new System.EventHandler(this.okBtn_Click);
            // 
            // helpBtn
            // 
            this.helpBtn.Location = new System.Drawing.Point(496, 408);
            this.helpBtn.Name = "helpBtn";
            this.helpBtn.Size = new System.Drawing.Size(80, 24);
            this.helpBtn.TabIndex = 3;
            this.helpBtn.Text = "Help";
            this.helpBtn.Click += new System.EventHandler(this.helpBtn_Click);
            // 
            // AttributesActionDlg
            // 
            this.AcceptButton = this.okBtn;
            this.AutoScaleBaseSize = new System.Drawing.Size(5, 13);
            this.CancelButton = this.cancelBtn;
            this.ClientSize = new System.Drawing.Size(586, 441);
            this.Controls.Add(this.cancelBtn);
            this.Controls.Add(this.okBtn);
            this.Controls.Add(this.helpBtn);
            this.Controls.Add(this.groupBox2);
            this.Controls.Add(this.groupBox3);
            this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog;
            this.MaximizeBox = false;
            this.MinimizeBox = false;
            this.Name = "AttributesActionDlg";
            this.ShowInTaskbar = false;
            this.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent;
            this.Text = "Change Attributes of Files";
            this.Load += new System.EventHandler(this.AttributesActionDlg_Load);
            this.HelpRequested += new System.Windows.Forms.HelpEventHandler(this.AttributesActionDlg_HelpRequested);
            this.groupBox2.ResumeLayout(false);
            this.groupBox3.ResumeLayout(false);
            this.ResumeLayout(false);

        }
		#endregion


        public void SetData(AttributesAction action, IModuleConfigServices services)
        {
            m_inAction = action;
            m_services = services;

            // The list edits a clone, so the caller's action stays as it was unless OK is clicked.
            FileSet fileSet = m_inAction.SourceFileSet.Clone();
            fileSet.Modified = false;
            sourceFileSetUC.UseFileSet ( fileSet );
            // The list then reports focus changes and add requests to the IFileSetControlContainer
            // members below.
            sourceFileSetUC.FileSetControlContainer = this;
            sourceFileSetUC.MessageBoxCaption = "Files and Folders Module";
        }


        /// <summary>
        /// Gives null unless OK was clicked, since the result is created only in okBtn_Click.
        /// </summary>
        public void GetData(out AttributesAction action)
        {
            action = m_outAction;
        }


        private void AttributesActionDlg_Load(object sender, System.EventArgs e)
        {
            // Without a prior SetData the controls keep their designer settings.
            if (m_inAction == null)
                return;

            // Checking a radio button raises its CheckedChanged handler, which enables or disables
            // the file list to match, so the list follows the saved source without a separate
            // call.
            if (m_inAction.SourceIncomingFileSet)
                incomingFileSetRB.Checked = true;
            else
                sourceFilesRB.Checked = true;

            if (m_inAction.ChangeFiles)
                filesRB.Checked = true;
            else
                foldersRB.Checked = true;

            // Any positive value shows as ticked and any negative as blank; e.g. a stored 5
            // becomes Checked and is saved back as 1 on OK.
            readOnlyCB.CheckState = ToCheckState(m_inAction.ReadOnlyAttrib);
            archiveCB.CheckState = ToCheckState(m_inAction.ArchiveAttrib);
            systemCB.CheckState = ToCheckState(m_inAction.SystemAttrib);
            hiddenCB.CheckState = ToCheckState(m_inAction.HiddenAttrib);
        }


        private void okBtn_Click(object sender, System.EventArgs e)
        {
            // This runs before the form closes, since okBtn's DialogResult is OK, so GetData sees
            // a complete action. The list's file set is kept even when the incoming file set is
            // chosen, so it's still there if the user switches back.
            m_outAction = new AttributesAction();
            m_outAction.SourceIncomingFileSet = incomingFileSetRB.Checked;
            m_outAction.SourceFileSet = sourceFileSetUC.FileSet;
            m_outAction.ChangeFiles = filesRB.Checked;
            m_outAction.ReadOnlyAttrib = ToAttribValue(readOnlyCB.CheckState);
            m_outAction.ArchiveAttrib = ToAttribValue(archiveCB.CheckState);
            m_outAction.SystemAttrib = ToAttribValue(systemCB.CheckState);
            m_outAction.HiddenAttrib = ToAttribValue(hiddenCB.CheckState);
        }


        /// <summary>
        /// 1 (set the attribute) is a tick, -1 (clear it) a blank and 0 (leave it) a grey tick.
        /// </summary>
        private static CheckState ToCheckState(int attribValue)
        {
            if (attribValue > 0)
                return CheckState.Checked;
            if (attribValue < 0)
                return CheckState.Unchecked;
            return CheckState.Indeterminate;
        }


        private static int ToAttribValue(CheckState checkState)
        {
            if (checkState == CheckState.Checked)
                return 1;
            if (checkState == CheckState.Unchecked)
                return -1;
            return 0;
        }


        private void helpBtn_Click(object sender, System.EventArgs e)
        {
            m_services.ShowBuiltInHelpPage("FilesAndFoldersModule_AttributesActionDlg");
        }


        private void AttributesActionDlg_HelpRequested(object sender, System.Windows.Forms.HelpEventArgs hlpevent)
        {
            // F1 shows the same page as the Help button.
            hlpevent.Handled = true;
            // InvokeOnClick runs helpBtn_Click, so both paths use the services given to SetData.
            this.InvokeOnClick(helpBtn, new EventArgs());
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
            // Both radio buttons share one group box, so switching fires both handlers; the result
            // depends only on sourceFilesRB, so their order doesn't matter.
            sourceFileSetUC.Enabled = sourceFilesRB.Checked;
        }


		#region IFileSetControlContainer Members

        void IFileSetControlContainer.OnItemsListEnter()
        {
            // Enter acts in the list rather than pressing OK; OnItemsListLeave restores it.
            AcceptButton = null;
        }


        void IFileSetControlContainer.OnItemsListLeave()
        {
            // Once focus leaves the list, Enter again clicks OK.
            AcceptButton = okBtn;
        }


        /// <summary>
        /// Leaves the supplied dialog as configured in InitializeComponent and returns true;
        /// OnAddFolder does the same for its folder browser.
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
