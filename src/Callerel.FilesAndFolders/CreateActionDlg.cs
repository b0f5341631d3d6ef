/*
 * Edits one file-creating action in a modal dialog: whether it takes the files supplied by the
 * previous step in the job or its own list. SetData must come first: it hands the list a clone of
 * the action's file set, and the Load handler then checks the radio button for the saved source.
 * OK builds a new CreateAction from the controls, which the caller reads with GetData once
 * ShowDialog returns OK.
 */
using System;
using System.Drawing;
using System.ComponentModel;
using System.Windows.Forms;

using Callerel.DataBatcherModuleItf;

namespace Callerel.FilesAndFolders
{
	internal class CreateActionDlg : System.Windows.Forms.Form, Callerel.DataBatcherModuleItf.IFileSetControlContainer
	{
        /// <summary>
        /// Set by SetData and read only in the Load handler.
        /// </summary>
        private CreateAction m_inAction;
        private IModuleConfigServices m_services;
        /// <summary>
        /// Null until okBtn_Click; GetData returns it.
        /// </summary>
        private CreateAction m_outAction;
		private System.Windows.Forms.Button cancelBtn;
		private System.Windows.Forms.Button okBtn;
		private System.Windows.Forms.Button helpBtn;
		private System.Windows.Forms.GroupBox groupBox2;
		private System.Windows.Forms.RadioButton incomingFileSetRB;
		private System.Windows.Forms.RadioButton sourceFilesRB;
        private Callerel.DataBatcherModuleItf.FileSetUC sourceFileSetUC;
        private System.Windows.Forms.Label label2;
        /// <summary>
		/// Required designer variable.
		/// </summary>
		private System.ComponentModel.Container components = null;


        public CreateActionDlg()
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
            // The designer's component container is disposed only on an explicit Dispose;
            // base.Dispose then releases the form and its child controls.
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
            this.cancelBtn = new System.Windows.Forms.Button();
            this.okBtn = new System.Windows.Forms.Button();
            this.helpBtn = new System.Windows.Forms.Button();
            this.groupBox2.SuspendLayout();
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
            this.groupBox2.Text = "Files to create";
            // 
            // label2
            // 
            this.label2.Location = new System.Drawing.Point(16, 248);
            this.label2.Name = "label2";
            this.label2.Size = new System.Drawing.Size(544, 32);
            this.label2.TabIndex = 3;
            this.label2.Text = "Items that don\'t exist are created: folders added with \'Add Folder\' are created " +
                "as folders, all other items as empty files.  Items that already exist are left alone.";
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
            this.cancelBtn.Location = new System.Drawing.Point(408, 304);
            this.cancelBtn.Name = "cancelBtn";
            this.cancelBtn.Size = new System.Drawing.Size(80, 24);
            this.cancelBtn.TabIndex = 2;
            this.cancelBtn.Text = "Cancel";
            // 
            // okBtn
            // 
            this.okBtn.DialogResult = System.Windows.Forms.DialogResult.OK;
            this.okBtn.Location = new System.Drawing.Point(320, 304);
            this.okBtn.Name = "okBtn";
            this.okBtn.Size = new System.Drawing.Size(80, 24);
            this.okBtn.TabIndex = 1;
            this.okBtn.Text = "OK";
            this.okBtn.Click += new System.EventHandler(this.okBtn_Click);
            // 
            // helpBtn
            // 
            this.helpBtn.Location = new System.Drawing.Point(496, 304);
            this.helpBtn.Name = "helpBtn";
            this.helpBtn.Size = new System.Drawing.Size(80, 24);
            this.helpBtn.TabIndex = 3;
            this.helpBtn.Text = "Help";
            this.helpBtn.Click += new System.EventHandler(this.helpBtn_Click);
            // 
            // CreateActionDlg
            // 
            this.AcceptButton = this.okBtn;
            this.AutoScaleBaseSize = new System.Drawing.Size(5, 13);
            this.CancelButton = this.cancelBtn;
            this.ClientSize = new System.Drawing.Size(586, 337);
            this.Controls.Add(this.cancelBtn);
            this.Controls.Add(this.okBtn);
            this.Controls.Add(this.helpBtn);
            this.Controls.Add(this.groupBox2);
            this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog;
            this.MaximizeBox = false;
            this.MinimizeBox = false;
            this.Name = "CreateActionDlg";
            this.ShowInTaskbar = false;
            this.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent;
            this.Text = "Create Files";
            this.Load += new System.EventHandler(this.CreateActionDlg_Load);
            this.HelpRequested += new System.Windows.Forms.HelpEventHandler(this.CreateActionDlg_HelpRequested);
            this.groupBox2.ResumeLayout(false);
            this.ResumeLayout(false);

        }
		#endregion


        public void SetData(CreateAction action, IModuleConfigServices services)
        {
            m_inAction = action;
            m_services = services;

            // The list edits a clone, so the caller's action stays as it was unless OK is clicked.
            FileSet fileSet = m_inAction.SourceFileSet.Clone();
            fileSet.Modified = false;
            sourceFileSetUC.UseFileSet ( fileSet );
            // The list then reports focus changes and add requests to the interface members below.
            sourceFileSetUC.FileSetControlContainer = this;
            sourceFileSetUC.MessageBoxCaption = "Files and Folders Module";
        }


        /// <summary>
        /// Gives null unless OK was clicked, since the result is created only in okBtn_Click.
        /// </summary>
        public void GetData(out CreateAction action)
        {
            action = m_outAction;
        }


        private void CreateActionDlg_Load(object sender, System.EventArgs e)
        {
            if (m_inAction == null)
                return;

            // Checking either button fires its CheckedChanged handler, which enables the list only
            // for 'These files'.
            if (m_inAction.SourceIncomingFileSet)
                incomingFileSetRB.Checked = true;
            else
                sourceFilesRB.Checked = true;
        }


        private void okBtn_Click(object sender, System.EventArgs e)
        {
            // Runs before the form closes with OK. The list's file set is kept even if the
            // incoming file set is chosen.
            m_outAction = new CreateAction();
            m_outAction.SourceIncomingFileSet = incomingFileSetRB.Checked;
            m_outAction.SourceFileSet = sourceFileSetUC.FileSet;
        }


        private void helpBtn_Click(object sender, System.EventArgs e)
        {
            m_services.ShowBuiltInHelpPage("FilesAndFoldersModule_CreateActionDlg");
        }


        private void CreateActionDlg_HelpRequested(object sender, System.Windows.Forms.HelpEventArgs hlpevent)
        {
            // F1 shows the same page as the Help button.
            hlpevent.Handled = true;
            // Goes through helpBtn_Click, so both paths use the services given to SetData.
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
            // Both handlers land here when the choice changes; only sourceFilesRB's state matters,
            // so their order doesn't.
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
        /// Leaves the supplied dialog as configured and returns true; OnAddFolder does the same for
        /// its folder browser.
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
