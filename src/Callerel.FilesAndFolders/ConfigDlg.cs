/*
 * Edits a job step's configuration, held as XML, as an ordered list of actions. SetData parses the
 * XML into an Actions collection; Add, Edit and Remove change that collection in memory, and each
 * is followed by RefreshActions, which rebuilds the list view from it. Editing goes through
 * EditAction, which opens the dialog that matches the action's type. Only OK serializes the
 * collection back to XML for GetData, so cancelling discards every change.
 */
using System;
using System.Globalization;
using System.Windows.Forms;

using Callerel.DataBatcherModuleItf;

namespace Callerel.FilesAndFolders
{
	/// <summary>
	/// The step configuration dialog: the list of the step's actions, which are run in order.
	/// </summary>
	internal class ConfigDlg : System.Windows.Forms.Form
	{
		private string m_stepName;
		private int m_stepNumber;
		private IModuleConfigServices m_services;
		/// <summary>
		/// The working collection; list view rows mirror it one to one by index, which Edit and
		/// Remove rely on.
		/// </summary>
		private Actions m_actions;
		/// <summary>
		/// Stays null unless OK is clicked.
		/// </summary>
		private string m_newConfigXml;
		private System.Windows.Forms.GroupBox configGB;
		private System.Windows.Forms.ListView actionsLV;
		private System.Windows.Forms.ColumnHeader nameCH;
		private System.Windows.Forms.ColumnHeader dataCH;
		private System.Windows.Forms.Button editBtn;
		private System.Windows.Forms.Button removeBtn;
		private System.Windows.Forms.Label label1;
		private System.Windows.Forms.ComboBox kindCombo;
		private System.Windows.Forms.Button addBtn;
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
			this.actionsLV = new System.Windows.Forms.ListView();
			this.nameCH = new System.Windows.Forms.ColumnHeader();
			this.dataCH = new System.Windows.Forms.ColumnHeader();
			this.editBtn = new System.Windows.Forms.Button();
			this.removeBtn = new System.Windows.Forms.Button();
			this.label1 = new System.Windows.Forms.Label();
			this.kindCombo = new System.Windows.Forms.ComboBox();
			this.addBtn = new System.Windows.Forms.Button();
			this.okBtn = new System.Windows.Forms.Button();
			this.cancelBtn = new System.Windows.Forms.Button();
			this.helpBtn = new System.Windows.Forms.Button();
			this.configGB.SuspendLayout();
			this.SuspendLayout();
			// 
			// configGB
			// 
			this.configGB.Controls.Add(this.actionsLV);
			this.configGB.Controls.Add(this.editBtn);
			this.configGB.Controls.Add(this.removeBtn);
			this.configGB.Controls.Add(this.label1);
			this.configGB.Controls.Add(this.kindCombo);
			this.configGB.Controls.Add(this.addBtn);
			this.configGB.Location = new System.Drawing.Point(8, 8);
			this.configGB.Name = "configGB";
			this.configGB.Size = new System.Drawing.Size(600, 296);
			this.configGB.TabIndex = 0;
			this.configGB.TabStop = false;
			this.configGB.Text = "Configuration";
			// 
			// actionsLV
			// 
			this.actionsLV.Columns.AddRange(new System.Windows.Forms.ColumnHeader[] {
				this.nameCH,
				this.dataCH});
			this.actionsLV.FullRowSelect = true;
			this.actionsLV.HideSelection = false;
			this.actionsLV.Location = new System.Drawing.Point(16, 20);
			this.actionsLV.MultiSelect = false;
			this.actionsLV.Name = "actionsLV";
			this.actionsLV.Size = new System.Drawing.Size(472, 232);
			this.actionsLV.TabIndex = 0;
			this.actionsLV.View = System.Windows.Forms.View.Details;
			this.actionsLV.SelectedIndexChanged += new System.EventHandler(this.actionsLV_SelectedIndexChanged);
			this.actionsLV.DoubleClick += new System.EventHandler(this.editBtn_Click);
			// 
			// nameCH
			// 
			this.nameCH.Text = "Action";
			this.nameCH.Width = 150;
			// 
			// dataCH
			// 
			this.dataCH.Text = "Settings";
			this.dataCH.Width = 318;
			// 
			// editBtn
			// 
			this.editBtn.Location = new System.Drawing.Point(496, 20);
			this.editBtn.Name = "editBtn";
			this.editBtn.Size = new System.Drawing.Size(88, 24);
			this.editBtn.TabIndex = 1;
			this.editBtn.Text = "&Edit...";
			this.editBtn.Click += new System.EventHandler(this.editBtn_Click);
			// 
			// removeBtn
			// 
			this.removeBtn.Location = new System.Drawing.Point(496, 52);
			this.removeBtn.Name = "removeBtn";
			this.removeBtn.Size = new System.Drawing.Size(88, 24);
			this.removeBtn.TabIndex = 2;
			this.removeBtn.Text = "&Remove";
			this.removeBtn.Click += new System.EventHandler(this.removeBtn_Click);
			// 
			// label1
			// 
			this.label1.Location = new System.Drawing.Point(16, 260);
			this.label1.Name = "label1";
			this.label1.Size = new System.Drawing.Size(72, 21);
			this.label1.TabIndex = 3;
			this.label1.Text = "&New action:";
			this.label1.TextAlign = System.Drawing.ContentAlignment.MiddleLeft;
			// 
			// kindCombo
			// 
			this.kindCombo.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
			this.kindCombo.Items.AddRange(new object[] {
				"Copy Files",
				"Create Files",
				"Delete Files",
				"Create Shortcuts to Files",
				"Change Attributes of Files",
				"Touch Files"});
			this.kindCombo.Location = new System.Drawing.Point(88, 260);
			this.kindCombo.Name = "kindCombo";
			this.kindCombo.Size = new System.Drawing.Size(208, 21);
			this.kindCombo.TabIndex = 4;
			// 
			// addBtn
			// 
			this.addBtn.Location = new System.Drawing.Point(304, 259);
			this.addBtn.Name = "addBtn";
			this.addBtn.Size = new System.Drawing.Size(88, 24);
			this.addBtn.TabIndex = 5;
			this.addBtn.Text = "&Add...";
			this.addBtn.Click += new System.EventHandler(this.addBtn_Click);
			// 
			// okBtn
			// 
			this.okBtn.DialogResult = System.Windows.Forms.DialogResult.OK;
			this.okBtn.Location = new System.Drawing.Point(352, 312);
			this.okBtn.Name = "okBtn";
			this.okBtn.Size = new System.Drawing.Size(80, 24);
			this.okBtn.TabIndex = 1;
			this.okBtn.Text = "OK";
			this.okBtn.Click += new System.EventHandler(this.okBtn_Click);
			// 
			// cancelBtn
			// 
			this.cancelBtn.DialogResult = System.Windows.Forms.DialogResult.Cancel;
			this.cancelBtn.Location = new System.Drawing.Point(440, 312);
			this.cancelBtn.Name = "cancelBtn";
			this.cancelBtn.Size = new System.Drawing.Size(80, 24);
			this.cancelBtn.TabIndex = 2;
			this.cancelBtn.Text = "Cancel";
			// 
			// helpBtn
			// 
			this.helpBtn.Location = new System.Drawing.Point(528, 312);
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
			this.ClientSize = new System.Drawing.Size(618, 345);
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
			this.Text = "Files and Folders Module";
			this.Load += new System.EventHandler(this.ConfigDlg_Load);
			this.HelpRequested += new System.Windows.Forms.HelpEventHandler(this.ConfigDlg_HelpRequested);
			this.configGB.ResumeLayout(false);
			this.ResumeLayout(false);

		}
		#endregion

		public void SetData(string configXml, string stepName, int stepNumber, IModuleConfigServices services)
		{
			m_stepName = stepName;
			m_stepNumber = stepNumber;
			m_services = services;

			// A configuration that can't be read is shown as an empty list of actions.
			m_actions = new Actions();
			// Any exception while parsing is caught; the new collection drops whatever was read
			// before the failure.
			try
			{
				m_actions.Load(configXml);
			}
			catch
			{
				m_actions = new Actions();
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
			if (m_stepName.Length == 0)
				configGB.Text = String.Format(CultureInfo.CurrentCulture, "Configuration of step number {0}", m_stepNumber);
			else
				configGB.Text = String.Format(CultureInfo.CurrentCulture, "Configuration of '{0}', step number {1}", m_stepName, m_stepNumber);

			// Selecting the first kind keeps kindCombo's index valid for addBtn_Click; -1 leaves
			// no action selected, so Edit and Remove start disabled.
			kindCombo.SelectedIndex = 0;
			RefreshActions(-1);
		}

		private void okBtn_Click(object sender, System.EventArgs e)
		{
			// Cancel skips this, so m_newConfigXml stays null.
			m_newConfigXml = m_actions.Save();
		}

		private void addBtn_Click(object sender, System.EventArgs e)
		{
			// Must follow the order of kindCombo's items: e.g. index 4, 'Change Attributes of
			// Files', picks AttributesAction. A new action with default values goes to its dialog
			// and, on OK, is appended and selected.
			Action[] kinds = { new CopyAction(), new CreateAction(), new DeleteAction(),
				new ShortcutsAction(), new AttributesAction(), new TouchAction() };
			Action action = EditAction(kinds[kindCombo.SelectedIndex]);
			if (action == null)
				return;
			m_actions.AddAction(action);
			RefreshActions(m_actions.Count - 1);
		}

		/// <summary>
		/// Edits a copy of the selected action, which replaces it on OK.
		/// </summary>
		private void editBtn_Click(object sender, System.EventArgs e)
		{
			// Also runs on a double-click in the list; with nothing selected it does nothing.
			if (actionsLV.SelectedIndices.Count == 0)
				return;
			// MultiSelect is off, so there is at most one selected index.
			int index = actionsLV.SelectedIndices[0];
			Action action = EditAction(m_actions[index].Clone());
			if (action == null)
				return;
			m_actions.ReplaceAction(index, action);
			RefreshActions(index);
		}

		private void removeBtn_Click(object sender, System.EventArgs e)
		{
			if (actionsLV.SelectedIndices.Count == 0)
				return;
			// Nothing is selected afterwards, so Edit and Remove stay disabled until the user
			// picks a row.
			m_actions.RemoveAction(actionsLV.SelectedIndices[0]);
			RefreshActions(-1);
		}

		private void actionsLV_SelectedIndexChanged(object sender, System.EventArgs e)
		{
			editBtn.Enabled = removeBtn.Enabled = actionsLV.SelectedIndices.Count > 0;
		}

		private void helpBtn_Click(object sender, System.EventArgs e)
		{
			m_services.ShowBuiltInHelpPage("FilesAndFoldersModule_ConfigDlg");
		}

		private void ConfigDlg_HelpRequested(object sender, System.Windows.Forms.HelpEventArgs hlpevent)
		{
			// F1 opens the same page as the Help button.
			hlpevent.Handled = true;
			this.InvokeOnClick(helpBtn, new EventArgs());
		}

		/// <summary>
		/// Shows the action in its dialog.  Returns the edited action, or null if the dialog was
		/// cancelled.
		/// </summary>
		private Action EditAction(Action action)
		{
			// Each branch shows the matching dialog, disposes it on return, and passes back what
			// that dialog's GetData gives.
			if (action is CopyAction)
			{
				using (CopyActionDlg dlg = new CopyActionDlg())
				{
					dlg.SetData((CopyAction)action, m_services);
					if (dlg.ShowDialog(this) != DialogResult.OK)
						return null;
					CopyAction result;
					dlg.GetData(out result);
					return result;
				}
			}
			if (action is CreateAction)
			{
				using (CreateActionDlg dlg = new CreateActionDlg())
				{
					dlg.SetData((CreateAction)action, m_services);
					if (dlg.ShowDialog(this) != DialogResult.OK)
						return null;
					CreateAction result;
					dlg.GetData(out result);
					return result;
				}
			}
			if (action is DeleteAction)
			{
				using (DeleteActionDlg dlg = new DeleteActionDlg())
				{
					dlg.SetData((DeleteAction)action, m_services);
					if (dlg.ShowDialog(this) != DialogResult.OK)
						return null;
					DeleteAction result;
					dlg.GetData(out result);
					return result;
				}
			}
			if (action is ShortcutsAction)
			{
				using (ShortcutsActionDlg dlg = new ShortcutsActionDlg())
				{
					dlg.SetData((ShortcutsAction)action, m_services);
					if (dlg.ShowDialog(this) != DialogResult.OK)
						return null;
					ShortcutsAction result;
					dlg.GetData(out result);
					return result;
				}
			}
			if (action is AttributesAction)
			{
				using (AttributesActionDlg dlg = new AttributesActionDlg())
				{
					dlg.SetData((AttributesAction)action, m_services);
					if (dlg.ShowDialog(this) != DialogResult.OK)
						return null;
					AttributesAction result;
					dlg.GetData(out result);
					return result;
				}
			}
			if (action is TouchAction)
			{
				using (TouchActionDlg dlg = new TouchActionDlg())
				{
					dlg.SetData((TouchAction)action, m_services);
					if (dlg.ShowDialog(this) != DialogResult.OK)
						return null;
					TouchAction result;
					dlg.GetData(out result);
					return result;
				}
			}
			// An action of none of these types comes back unchanged without a dialog, so Add would
			// append it as it is.
			return action;
		}

		/// <summary>
		/// Shows every action by its name and settings, and selects one (or none, with -1).
		/// </summary>
		private void RefreshActions(int selectedIndex)
		{
			// Rows are rebuilt in collection order, so row i shows m_actions[i].
			actionsLV.Items.Clear();
			foreach (Action action in m_actions)
				actionsLV.Items.Add(new ListViewItem(new string[] { action.Name, action.Data }));
			// Setting Selected raises SelectedIndexChanged; the direct call below covers the -1
			// case, so the buttons match even when nothing is selected.
			if (selectedIndex >= 0)
				actionsLV.Items[selectedIndex].Selected = true;
			actionsLV_SelectedIndexChanged(this, EventArgs.Empty);
		}
	}
}
