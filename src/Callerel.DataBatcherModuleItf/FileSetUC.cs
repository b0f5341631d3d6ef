using System;
using System.ComponentModel;
using System.IO;
using System.Windows.Forms;

namespace Callerel.DataBatcherModuleItf
{
	/// <summary>
	/// A user control that edits a FileSet in place: files and folders are added through the Add
	/// Files and Add Folder dialogs, or typed in (a wildcard specification is a normal item), and
	/// each item is shown with its status.
	/// </summary>
	public class FileSetUC : System.Windows.Forms.UserControl
	{
		#region Private data members

		private FileSet m_fileSet = new FileSet();
		private IFileSetControlContainer m_fileSetControlContainer;
		private string m_openFileDialogTitle = "Add File Pathname(s)";
		private string m_openFileDialogFilter = "All Files (*.*)|*.*";
		private int m_openFileDialogFilterIndex = 1;
		private bool m_openFileDialogCheckFileExists;
		private bool m_openFileDialogCheckPathExists;
		private bool m_openFileDialogDereferenceLinks = true;
		private bool m_retainOpenFileDialogFilterIndex;
		private bool m_addFullPathnames = true;
		private bool m_allowDuplicates = true;
		private bool m_useSpecialFolderPathnames;
		private string m_messageBoxCaption = "DataBatcher";

		/// <summary>
		/// Set while the controls are filled from the selected item, so that their change events
		/// don't write back to the FileSet.
		/// </summary>
		private bool m_updatingControls;

		#endregion

		#region Windows Form Designer generated code

		private System.Windows.Forms.ListView itemsLV;
		private System.Windows.Forms.ColumnHeader pathnameCH;
		private System.Windows.Forms.ColumnHeader subfoldersCH;
		private System.Windows.Forms.ColumnHeader statusCH;
		private System.Windows.Forms.Button addFilesBtn;
		private System.Windows.Forms.Button addFolderBtn;
		private System.Windows.Forms.Button addBtn;
		private System.Windows.Forms.Button updateBtn;
		private System.Windows.Forms.Button removeBtn;
		private System.Windows.Forms.TextBox pathnameTB;
		private System.Windows.Forms.CheckBox includeSubfoldersCB;

		/// <summary>
		/// Required designer variable.
		/// </summary>
		private System.ComponentModel.Container components = null;

		#endregion

		public FileSetUC()
		{
			//
			// Required for Windows Form Designer support
			//
			InitializeComponent();
			UpdateButtons();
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
			this.itemsLV = new System.Windows.Forms.ListView();
			this.pathnameCH = new System.Windows.Forms.ColumnHeader();
			this.subfoldersCH = new System.Windows.Forms.ColumnHeader();
			this.statusCH = new System.Windows.Forms.ColumnHeader();
			this.addFilesBtn = new System.Windows.Forms.Button();
			this.addFolderBtn = new System.Windows.Forms.Button();
			this.addBtn = new System.Windows.Forms.Button();
			this.updateBtn = new System.Windows.Forms.Button();
			this.removeBtn = new System.Windows.Forms.Button();
			this.pathnameTB = new System.Windows.Forms.TextBox();
			this.includeSubfoldersCB = new System.Windows.Forms.CheckBox();
			this.SuspendLayout();
			// 
			// itemsLV
			// 
			this.itemsLV.Anchor = ((System.Windows.Forms.AnchorStyles)((((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Bottom) 
				| System.Windows.Forms.AnchorStyles.Left) 
				| System.Windows.Forms.AnchorStyles.Right)));
			this.itemsLV.Columns.AddRange(new System.Windows.Forms.ColumnHeader[] {
				this.pathnameCH,
				this.subfoldersCH,
				this.statusCH});
			this.itemsLV.FullRowSelect = true;
			this.itemsLV.HideSelection = false;
			this.itemsLV.Location = new System.Drawing.Point(0, 0);
			this.itemsLV.Name = "itemsLV";
			this.itemsLV.Size = new System.Drawing.Size(368, 168);
			this.itemsLV.TabIndex = 0;
			this.itemsLV.View = System.Windows.Forms.View.Details;
			this.itemsLV.SelectedIndexChanged += new System.EventHandler(this.itemsLV_SelectedIndexChanged);
			this.itemsLV.Enter += new System.EventHandler(this.itemsLV_Enter);
			this.itemsLV.Leave += new System.EventHandler(this.itemsLV_Leave);
			this.itemsLV.KeyDown += new System.Windows.Forms.KeyEventHandler(this.itemsLV_KeyDown);
			// 
			// pathnameCH
			// 
			this.pathnameCH.Text = "Pathname";
			this.pathnameCH.Width = 180;
			// 
			// subfoldersCH
			// 
			this.subfoldersCH.Text = "Subfolders";
			this.subfoldersCH.Width = 70;
			// 
			// statusCH
			// 
			this.statusCH.Text = "Status";
			this.statusCH.Width = 112;
			// 
			// addFilesBtn
			// 
			this.addFilesBtn.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Right)));
			this.addFilesBtn.Location = new System.Drawing.Point(376, 0);
			this.addFilesBtn.Name = "addFilesBtn";
			this.addFilesBtn.Size = new System.Drawing.Size(80, 24);
			this.addFilesBtn.TabIndex = 3;
			this.addFilesBtn.Text = "Add &Files...";
			this.addFilesBtn.Click += new System.EventHandler(this.addFilesBtn_Click);
			// 
			// addFolderBtn
			// 
			this.addFolderBtn.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Right)));
			this.addFolderBtn.Location = new System.Drawing.Point(376, 28);
			this.addFolderBtn.Name = "addFolderBtn";
			this.addFolderBtn.Size = new System.Drawing.Size(80, 24);
			this.addFolderBtn.TabIndex = 4;
			this.addFolderBtn.Text = "Add F&older...";
			this.addFolderBtn.Click += new System.EventHandler(this.addFolderBtn_Click);
			// 
			// addBtn
			// 
			this.addBtn.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Right)));
			this.addBtn.Location = new System.Drawing.Point(376, 64);
			this.addBtn.Name = "addBtn";
			this.addBtn.Size = new System.Drawing.Size(80, 24);
			this.addBtn.TabIndex = 5;
			this.addBtn.Text = "&Add";
			this.addBtn.Click += new System.EventHandler(this.addBtn_Click);
			// 
			// updateBtn
			// 
			this.updateBtn.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Right)));
			this.updateBtn.Location = new System.Drawing.Point(376, 92);
			this.updateBtn.Name = "updateBtn";
			this.updateBtn.Size = new System.Drawing.Size(80, 24);
			this.updateBtn.TabIndex = 6;
			this.updateBtn.Text = "&Update";
			this.updateBtn.Click += new System.EventHandler(this.updateBtn_Click);
			// 
			// removeBtn
			// 
			this.removeBtn.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Right)));
			this.removeBtn.Location = new System.Drawing.Point(376, 120);
			this.removeBtn.Name = "removeBtn";
			this.removeBtn.Size = new System.Drawing.Size(80, 24);
			this.removeBtn.TabIndex = 7;
			this.removeBtn.Text = "&Remove";
			this.removeBtn.Click += new System.EventHandler(this.removeBtn_Click);
			// 
			// pathnameTB
			// 
			this.pathnameTB.Anchor = ((System.Windows.Forms.AnchorStyles)(((System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Left) 
				| System.Windows.Forms.AnchorStyles.Right)));
			this.pathnameTB.Location = new System.Drawing.Point(0, 176);
			this.pathnameTB.Name = "pathnameTB";
			this.pathnameTB.Size = new System.Drawing.Size(368, 20);
			this.pathnameTB.TabIndex = 1;
			this.pathnameTB.TextChanged += new System.EventHandler(this.pathnameTB_TextChanged);
			// 
			// includeSubfoldersCB
			// 
			this.includeSubfoldersCB.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Right)));
			this.includeSubfoldersCB.Location = new System.Drawing.Point(376, 176);
			this.includeSubfoldersCB.Name = "includeSubfoldersCB";
			this.includeSubfoldersCB.Size = new System.Drawing.Size(80, 20);
			this.includeSubfoldersCB.TabIndex = 2;
			this.includeSubfoldersCB.Text = "Su&bfolders";
			this.includeSubfoldersCB.CheckedChanged += new System.EventHandler(this.includeSubfoldersCB_CheckedChanged);
			// 
			// FileSetUC
			// 
			this.Controls.Add(this.itemsLV);
			this.Controls.Add(this.pathnameTB);
			this.Controls.Add(this.includeSubfoldersCB);
			this.Controls.Add(this.addFilesBtn);
			this.Controls.Add(this.addFolderBtn);
			this.Controls.Add(this.addBtn);
			this.Controls.Add(this.updateBtn);
			this.Controls.Add(this.removeBtn);
			this.Name = "FileSetUC";
			this.Size = new System.Drawing.Size(456, 200);
			this.ResumeLayout(false);

		}
		#endregion

		#region Public properties

		/// <summary>
		/// Gets the FileSet that the control edits.
		/// </summary>
		[Browsable(false)]
		public FileSet FileSet
		{
			get { return m_fileSet; }
		}

		/// <summary>
		/// Gets or sets the container that takes part in the control's actions; may be null.
		/// </summary>
		public IFileSetControlContainer FileSetControlContainer
		{
			get { return m_fileSetControlContainer; }
			set { m_fileSetControlContainer = value; }
		}

		public bool AddFilesButtonEnabled
		{
			get { return addFilesBtn.Enabled; }
			set { addFilesBtn.Enabled = value; }
		}

		public bool AddFolderButtonEnabled
		{
			get { return addFolderBtn.Enabled; }
			set { addFolderBtn.Enabled = value; }
		}

		public string OpenFileDialogTitle
		{
			get { return m_openFileDialogTitle; }
			set { m_openFileDialogTitle = value; }
		}

		public string OpenFileDialogFilter
		{
			get { return m_openFileDialogFilter; }
			set { m_openFileDialogFilter = value; }
		}

		public int OpenFileDialogFilterIndex
		{
			get { return m_openFileDialogFilterIndex; }
			set { m_openFileDialogFilterIndex = value; }
		}

		public bool OpenFileDialogCheckFileExists
		{
			get { return m_openFileDialogCheckFileExists; }
			set { m_openFileDialogCheckFileExists = value; }
		}

		public bool OpenFileDialogCheckPathExists
		{
			get { return m_openFileDialogCheckPathExists; }
			set { m_openFileDialogCheckPathExists = value; }
		}

		public bool OpenFileDialogDereferenceLinks
		{
			get { return m_openFileDialogDereferenceLinks; }
			set { m_openFileDialogDereferenceLinks = value; }
		}

		/// <summary>
		/// Gets or sets whether the filter the user picked last is used the next time the Add Files
		/// dialog is shown.
		/// </summary>
		public bool RetainOpenFileDialogFilterIndex
		{
			get { return m_retainOpenFileDialogFilterIndex; }
			set { m_retainOpenFileDialogFilterIndex = value; }
		}

		/// <summary>
		/// Gets or sets whether added files and folders go in as full pathnames or as names alone.
		/// </summary>
		public bool AddFullPathnames
		{
			get { return m_addFullPathnames; }
			set { m_addFullPathnames = value; }
		}

		/// <summary>
		/// Gets or sets whether a pathname that is already in the FileSet can be added again.
		/// </summary>
		public bool AllowDuplicates
		{
			get { return m_allowDuplicates; }
			set { m_allowDuplicates = value; }
		}

		/// <summary>
		/// Gets or sets whether added pathnames under My Documents or the Desktop are stored as
		/// %My Documents%\... or %Desktop%\..., which Helper.ResolveSpecialPathname resolves.
		/// </summary>
		public bool UseSpecialFolderPathnames
		{
			get { return m_useSpecialFolderPathnames; }
			set { m_useSpecialFolderPathnames = value; }
		}

		public string MessageBoxCaption
		{
			get { return m_messageBoxCaption; }
			set { m_messageBoxCaption = value; }
		}

		#endregion

		#region Public methods

		/// <summary>
		/// Hands the control the FileSet to edit; the control edits it in place.
		/// </summary>
		public void UseFileSet(FileSet fileSet)
		{
			if (fileSet == null)
				throw new ArgumentNullException("fileSet");
			m_fileSet = fileSet;
			RefreshItems();
		}

		#endregion

		#region Event handlers

		private void addFilesBtn_Click(object sender, System.EventArgs e)
		{
			using (OpenFileDialog openFileDialog = new OpenFileDialog())
			{
				openFileDialog.Multiselect = true;
				openFileDialog.Title = m_openFileDialogTitle;
				openFileDialog.Filter = m_openFileDialogFilter;
				openFileDialog.FilterIndex = m_openFileDialogFilterIndex;
				openFileDialog.CheckFileExists = m_openFileDialogCheckFileExists;
				openFileDialog.CheckPathExists = m_openFileDialogCheckPathExists;
				openFileDialog.DereferenceLinks = m_openFileDialogDereferenceLinks;
				// The container may change the dialog (e.g. its filter) or call the addition off.
				if (m_fileSetControlContainer != null && !m_fileSetControlContainer.OnAddFiles(openFileDialog))
					return;
				if (openFileDialog.ShowDialog(this) != DialogResult.OK)
					return;
				if (m_retainOpenFileDialogFilterIndex)
					m_openFileDialogFilterIndex = openFileDialog.FilterIndex;
				foreach (string pathname in openFileDialog.FileNames)
					AddPathname(pathname, true);
			}
		}

		private void addFolderBtn_Click(object sender, System.EventArgs e)
		{
			using (FolderBrowserDialog folderBrowserDialog = new FolderBrowserDialog())
			{
				folderBrowserDialog.Description = "Specify the folder to add";
				if (m_fileSetControlContainer != null && !m_fileSetControlContainer.OnAddFolder(folderBrowserDialog))
					return;
				if (folderBrowserDialog.ShowDialog(this) != DialogResult.OK)
					return;
				AddPathname(folderBrowserDialog.SelectedPath, false);
			}
		}

		private void addBtn_Click(object sender, System.EventArgs e)
		{
			string pathname = pathnameTB.Text.Trim();
			if (pathname.Length == 0)
				return;
			if (AddPathname(pathname, true))
				pathnameTB.Text = "";
		}

		/// <summary>
		/// Gives the selected item the pathname in the text box.
		/// </summary>
		private void updateBtn_Click(object sender, System.EventArgs e)
		{
			string pathname = pathnameTB.Text.Trim();
			if (itemsLV.SelectedIndices.Count != 1 || pathname.Length == 0)
				return;
			int index = itemsLV.SelectedIndices[0];
			m_fileSet[index].Pathname = pathname;
			RefreshItems();
			itemsLV.Items[index].Selected = true;
		}

		private void removeBtn_Click(object sender, System.EventArgs e)
		{
			// Removed from the end, so the indices still to be removed stay valid.
			for (int i = itemsLV.SelectedIndices.Count - 1; i >= 0; i--)
				m_fileSet.RemoveAt(itemsLV.SelectedIndices[i]);
			RefreshItems();
		}

		private void itemsLV_KeyDown(object sender, System.Windows.Forms.KeyEventArgs e)
		{
			if (e.KeyCode == Keys.Delete)
				removeBtn_Click(sender, e);
		}

		private void itemsLV_SelectedIndexChanged(object sender, System.EventArgs e)
		{
			if (itemsLV.SelectedIndices.Count > 0)
			{
				FileSetItem item = m_fileSet[itemsLV.SelectedIndices[0]];
				m_updatingControls = true;
				pathnameTB.Text = item.Pathname;
				includeSubfoldersCB.Checked = item.IncludeSubfolders;
				m_updatingControls = false;
			}
			UpdateButtons();
		}

		private void includeSubfoldersCB_CheckedChanged(object sender, System.EventArgs e)
		{
			if (m_updatingControls)
				return;
			foreach (int index in itemsLV.SelectedIndices)
			{
				m_fileSet[index].IncludeSubfolders = includeSubfoldersCB.Checked;
				itemsLV.Items[index].SubItems[1].Text = includeSubfoldersCB.Checked ? "Yes" : "No";
			}
		}

		private void pathnameTB_TextChanged(object sender, System.EventArgs e)
		{
			UpdateButtons();
		}

		private void itemsLV_Enter(object sender, System.EventArgs e)
		{
			if (m_fileSetControlContainer != null)
				m_fileSetControlContainer.OnItemsListEnter();
		}

		private void itemsLV_Leave(object sender, System.EventArgs e)
		{
			if (m_fileSetControlContainer != null)
				m_fileSetControlContainer.OnItemsListLeave();
		}

		#endregion

		#region Private methods

		/// <summary>
		/// Adds a pathname to the FileSet, following the control's settings.  Returns false when
		/// the pathname is refused as a duplicate.
		/// </summary>
		private bool AddPathname(string pathname, bool createAsFile)
		{
			if (!m_addFullPathnames)
				pathname = Path.GetFileName(pathname.TrimEnd('\\', '/'));
			if (m_useSpecialFolderPathnames)
				pathname = ToSpecialFolderPathname(pathname);

			if (m_fileSet.Add(new FileSetItem(pathname, createAsFile), m_allowDuplicates) < 0)
			{
				MessageBox.Show(this, "'" + pathname + "' is already in the list.", m_messageBoxCaption,
					MessageBoxButtons.OK, MessageBoxIcon.Information);
				return false;
			}
			RefreshItems();
			return true;
		}

		/// <summary>
		/// Replaces the Desktop or My Documents folder at the start of a pathname with its token.
		/// The Desktop is tried first, because it may lie within My Documents.
		/// </summary>
		private static string ToSpecialFolderPathname(string pathname)
		{
			string[,] specialFolders = {
				{ Environment.GetFolderPath(Environment.SpecialFolder.DesktopDirectory), "%Desktop%" },
				{ Environment.GetFolderPath(Environment.SpecialFolder.Personal), "%My Documents%" } };
			for (int i = 0; i < specialFolders.GetLength(0); i++)
			{
				string folder = specialFolders[i, 0].TrimEnd('\\', '/');
				if (folder.Length == 0)
					continue;
				if (String.Compare(pathname, folder, StringComparison.OrdinalIgnoreCase) == 0)
					return specialFolders[i, 1];
				if (pathname.StartsWith(folder, StringComparison.OrdinalIgnoreCase) &&
					(pathname[folder.Length] == '\\' || pathname[folder.Length] == '/'))
					return specialFolders[i, 1] + "\\" + pathname.Substring(folder.Length + 1);
			}
			return pathname;
		}

		/// <summary>
		/// Shows every item of the FileSet with its Include Subfolders flag and status.
		/// </summary>
		private void RefreshItems()
		{
			itemsLV.BeginUpdate();
			itemsLV.Items.Clear();
			foreach (FileSetItem item in m_fileSet)
			{
				itemsLV.Items.Add(new ListViewItem(new string[] {
					item.Pathname, item.IncludeSubfolders ? "Yes" : "No", item.CheckStatus().StatusText }));
			}
			itemsLV.EndUpdate();
			UpdateButtons();
		}

		private void UpdateButtons()
		{
			int selected = itemsLV.SelectedIndices.Count;
			addBtn.Enabled = pathnameTB.Text.Trim().Length > 0;
			updateBtn.Enabled = selected == 1 && addBtn.Enabled;
			removeBtn.Enabled = selected > 0;
			includeSubfoldersCB.Enabled = selected > 0;
		}

		#endregion
	}
}
