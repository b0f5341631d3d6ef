/*
 * A modal Windows Forms dialog that edits one TouchAction: which files to touch (the set passed in
 * by the previous job step, or an explicit list), which of the Modified, Created and Accessed
 * times to change, and how to change them. The caller calls SetData, then ShowDialog, then
 * GetData. Load copies the stored action into the controls, and the OK click builds a new action
 * back out of them. CheckedChanged handlers on the radio buttons enable only the controls that
 * belong to the chosen source and mode. The dialog also serves as the file-set control's
 * container, switching the accept button while the item list has focus.
 */
using System ;
using System.ComponentModel ;
using System.Drawing ;
using System.Windows.Forms ;
using System.IO ;
using System.Globalization ;
using Callerel.DataBatcherModuleItf ;

namespace Callerel.FilesAndFolders
{
	/// <summary>
	/// Summary description for TouchActionDlg.
	/// </summary>
	internal class TouchActionDlg : System.Windows.Forms.Form, IFileSetControlContainer
	{
		/// <summary>
		/// The action passed to SetData, used only to fill the controls on Load.
		/// </summary>
		private TouchAction				m_inAction ;
		/// <summary>
		/// Set by SetData and used only by the Help handlers, so SetData must run before the user
		/// can press Help or F1.
		/// </summary>
		private IModuleConfigServices	m_services ;
		/// <summary>
		/// Null until OK is pressed, then a new action built from the controls.
		/// </summary>
		private TouchAction				m_outAction ;
		/// <summary>
		/// InitializeComponent never assigns this, so it stays null; Dispose checks for that.
		/// </summary>
		private System.ComponentModel.IContainer components;
		private System.Windows.Forms.GroupBox groupBox2;
		private System.Windows.Forms.GroupBox groupBox1;
		private System.Windows.Forms.Label label1;
		/// <summary>
		/// Edits the clone made in SetData; okBtn_Click reads its FileSet into the output action.
		/// </summary>
		private Callerel.DataBatcherModuleItf.FileSetUC sourceFileSetUC;
		private System.Windows.Forms.RadioButton incomingFileSetRB;
		private System.Windows.Forms.RadioButton sourceFilesRB;
		private System.Windows.Forms.Button cancelBtn;
		private System.Windows.Forms.Button okBtn;
		private System.Windows.Forms.Button helpBtn;
		private System.Windows.Forms.CheckBox ignoreFilesCB;
		private System.Windows.Forms.CheckBox ignoreFoldersCB;
		private System.Windows.Forms.CheckBox touchAccessedCB;
		private System.Windows.Forms.CheckBox touchCreatedCB;
		private System.Windows.Forms.CheckBox touchModifiedCB;
		private System.Windows.Forms.Label label2;
		private System.Windows.Forms.GroupBox groupBox3;
		private System.Windows.Forms.RadioButton setDateTimeRB;
		private System.Windows.Forms.RadioButton setCurrentDateTimeRB;
		private System.Windows.Forms.CheckBox setDateCB;
		private System.Windows.Forms.DateTimePicker timePicker;
		private System.Windows.Forms.DateTimePicker datePicker;
		private System.Windows.Forms.CheckBox setTimeCB;
		private System.Windows.Forms.Label daysLabel;
		private System.Windows.Forms.TextBox daysTB;
		private System.Windows.Forms.RadioButton changePreviousRB;
		private System.Windows.Forms.Label secondsLabel;
		private System.Windows.Forms.TextBox secondsTB;
		private System.Windows.Forms.Label minutesLabel;
		private System.Windows.Forms.TextBox minutesTB;
		private System.Windows.Forms.Label hoursLabel;
		private System.Windows.Forms.TextBox hoursTB;

		/// <summary>
		/// The controls start with designer values; SetData must follow before ShowDialog, because
		/// Load reads what SetData stored.
		/// </summary>
		public TouchActionDlg()
		{
			//
			// Required for Windows Form Designer support
			//
			InitializeComponent();
		}

		/// <summary>
		/// Copies in the data of the action to edit. Also provides the
		/// services interface that the dialog can use.
		/// </summary>
		public void SetData(
						TouchAction action,
						IModuleConfigServices services)
		{
			// action must not be null, and its SourceFileSet is dereferenced just below, so that
			// must be set as well.
			m_inAction = action ;
			m_services = services ;

			// The control works on a clone rather than on m_inAction.SourceFileSet itself.
			// Modified is cleared so the clone starts out unmodified.
			FileSet newFileSet = m_inAction.SourceFileSet.Clone() ;
			newFileSet.Modified = false ;
			sourceFileSetUC.UseFileSet(newFileSet) ;
			// Routes the control's item-list focus and add-dialog callbacks to the explicit
			// IFileSetControlContainer members at the end of this class.
			sourceFileSetUC.FileSetControlContainer = this ;
			// Replaces the "DataBatcher" caption set in the designer.
			sourceFileSetUC.MessageBoxCaption = "Files and Folders Module" ;
		}

		/// <summary>
		/// After DialogResult.OK is returned from ShowDialog(), the caller
		/// can use this method to retrieve the resulting action.
		/// </summary>
		public void GetData(out TouchAction action)
		{
			action = m_outAction ;
		}

		/// <summary>
		/// Load runs when the form is first shown, so the data must already be in place from
		/// SetData.
		/// </summary>
		private void TouchActionDlg_Load(object sender, System.EventArgs e)
		{
			// If SetData was never called, the controls keep their designer values, such as "+0"
			// in the offset boxes.
			if (m_inAction == null)
				return ;

			// Checking either button raises CheckedChanged, so the file list is enabled only for
			// "These files".
			if (m_inAction.SourceIncomingFileSet)
				incomingFileSetRB.Checked = true ;
			else
				sourceFilesRB.Checked = true ;

			ignoreFilesCB.Checked = m_inAction.IgnoreFiles ;
			ignoreFoldersCB.Checked = m_inAction.IgnoreFolders ;

			touchModifiedCB.Checked = m_inAction.TouchModified ;
			touchCreatedCB.Checked = m_inAction.TouchCreated ;
			touchAccessedCB.Checked = m_inAction.TouchAccessed ;

			// Checking a radio button raises CheckedChanged, which enables the controls for that
			// mode through OnTouchModeRadioButtonChange. Any unknown mode falls back to the
			// current date/time.
			switch (m_inAction.TouchMode)
			{
				case FileTouchMode.SetCurrentDateTime :
					setCurrentDateTimeRB.Checked = true ;
					break ;
				case FileTouchMode.SetSpecifiedDateTime :
					setDateTimeRB.Checked = true ;
					break ;
				case FileTouchMode.ModifyCurrentDateTime :
					changePreviousRB.Checked = true ;
					break ;
				default :
					setCurrentDateTimeRB.Checked = true ;
					break ;
			}

			// Assigning a DateTimePicker a value outside its MinDate..MaxDate range throws, so the
			// stored Date and Time must lie in that range even when the pickers are disabled.
			setDateCB.Checked = m_inAction.SetDate ;
			datePicker.Value = m_inAction.Date ;
			setTimeCB.Checked = m_inAction.SetTime ;
			timePicker.Value = m_inAction.Time ;

			// The invariant culture keeps '.' as the decimal separator in every locale, so 1.5 is
			// shown as "1.5" and never as "1,5".
			daysTB.Text = m_inAction.Days.ToString(
						CultureInfo.InvariantCulture) ;
			hoursTB.Text = m_inAction.Hours.ToString(
						CultureInfo.InvariantCulture) ;
			minutesTB.Text = m_inAction.Minutes.ToString(
						CultureInfo.InvariantCulture) ;
			secondsTB.Text = m_inAction.Seconds.ToString(
						CultureInfo.InvariantCulture) ;
		}

		/// <summary>
		/// The designer gives this button DialogResult.OK, so the form closes after this handler.
		/// m_outAction is set only here, so GetData returns null unless OK was pressed.
		/// </summary>
		private void okBtn_Click(object sender, System.EventArgs e)
		{
			// A fresh action is built rather than changing m_inAction, so Cancel leaves the
			// caller's action and its file set untouched.
			m_outAction = new TouchAction() ;
			m_outAction.SourceIncomingFileSet = incomingFileSetRB.Checked ;
			// Stored whether or not the incoming set is chosen, so the list is kept if the user
			// switches sources later.
			m_outAction.SourceFileSet = sourceFileSetUC.FileSet ;

			m_outAction.IgnoreFiles = ignoreFilesCB.Checked ;
			m_outAction.IgnoreFolders = ignoreFoldersCB.Checked ;

			m_outAction.TouchModified = touchModifiedCB.Checked ;
			m_outAction.TouchCreated = touchCreatedCB.Checked ;
			m_outAction.TouchAccessed = touchAccessedCB.Checked ;

			// If Load returned early, none of the three buttons is checked (the designer checks
			// none), so the last branch stores SetCurrentDateTime.
			if (setCurrentDateTimeRB.Checked)
				m_outAction.TouchMode = FileTouchMode.SetCurrentDateTime ;
			else if (setDateTimeRB.Checked)
				m_outAction.TouchMode = FileTouchMode.SetSpecifiedDateTime ;
			else if (changePreviousRB.Checked)
				m_outAction.TouchMode =
									FileTouchMode.ModifyCurrentDateTime ;
			else
				m_outAction.TouchMode = FileTouchMode.SetCurrentDateTime ;

			m_outAction.SetDate = setDateCB.Checked ;
			// Date, time and offsets are stored whatever the mode, so switching modes later
			// restores the last entered values.
			m_outAction.Date = datePicker.Value ;
			m_outAction.SetTime = setTimeCB.Checked ;
			m_outAction.Time = timePicker.Value ;

			// Each offset is read with 0.0 as the default.
			m_outAction.Days = Helper.StringToDouble(daysTB.Text, 0.0) ;
			m_outAction.Hours = Helper.StringToDouble(hoursTB.Text, 0.0) ;
			m_outAction.Minutes=Helper.StringToDouble(minutesTB.Text, 0.0);
			m_outAction.Seconds=Helper.StringToDouble(secondsTB.Text, 0.0);
		}

		/// <summary>
		/// A RadioButton raises CheckedChanged both when it becomes checked and when it becomes
		/// unchecked, so a single switch runs OnTouchModeRadioButtonChange twice. That is harmless,
		/// because the routine reads the current state and sets every control each time.
		/// </summary>
		private void setCurrentDateTimeRB_CheckedChanged(object sender,
					System.EventArgs e)
		{
			OnTouchModeRadioButtonChange() ;
		}

		private void setDateTimeRB_CheckedChanged(object sender,
					System.EventArgs e)
		{
			OnTouchModeRadioButtonChange() ;
		}

		private void changePreviousRB_CheckedChanged(object sender,
					System.EventArgs e)
		{
			OnTouchModeRadioButtonChange() ;
		}

		/// <summary>
		/// At most one group is enabled: the pickers for a set date/time, the offsets for a change
		/// of the previous date/time, and neither for the current date/time.
		/// </summary>
		private void OnTouchModeRadioButtonChange()
		{
			// setDateTimeRB is tested first, then changePreviousRB. The last branch covers
			// setCurrentDateTimeRB and also the case where no button is checked, and it disables
			// both groups.
			if (setDateTimeRB.Checked)
			{
				setDateCB.Enabled = true ;
				datePicker.Enabled = true ;
				setTimeCB.Enabled = true ;
				timePicker.Enabled = true ;

				daysLabel.Enabled = false ;
				daysTB.Enabled = false ;
				hoursLabel.Enabled = false ;
				hoursTB.Enabled = false ;
				minutesLabel.Enabled = false ;
				minutesTB.Enabled = false ;
				secondsLabel.Enabled = false ;
				secondsTB.Enabled = false ;
			}
			else if (changePreviousRB.Checked)
			{
				setDateCB.Enabled = false ;
				datePicker.Enabled = false ;
				setTimeCB.Enabled = false ;
				timePicker.Enabled = false ;

				daysLabel.Enabled = true ;
				daysTB.Enabled = true ;
				hoursLabel.Enabled = true ;
				hoursTB.Enabled = true ;
				minutesLabel.Enabled = true ;
				minutesTB.Enabled = true ;
				secondsLabel.Enabled = true ;
				secondsTB.Enabled = true ;
			}
			else
			{
				setDateCB.Enabled = false ;
				datePicker.Enabled = false ;
				setTimeCB.Enabled = false ;
				timePicker.Enabled = false ;

				daysLabel.Enabled = false ;
				daysTB.Enabled = false ;
				hoursLabel.Enabled = false ;
				hoursTB.Enabled = false ;
				minutesLabel.Enabled = false ;
				minutesTB.Enabled = false ;
				secondsLabel.Enabled = false ;
				secondsTB.Enabled = false ;
			}
		}

		/// <summary>
		/// Each Leave handler rewrites only its own box, so the other offsets keep whatever the
		/// user typed until they lose focus.
		/// </summary>
		private void daysTB_Leave(object sender, System.EventArgs e)
		{
			ValidateNumberTextBox(daysTB) ;
		}

		private void hoursTB_Leave(object sender, System.EventArgs e)
		{
			ValidateNumberTextBox(hoursTB) ;
		}

		private void minutesTB_Leave(object sender, System.EventArgs e)
		{
			ValidateNumberTextBox(minutesTB) ;
		}

		private void secondsTB_Leave(object sender, System.EventArgs e)
		{
			ValidateNumberTextBox(secondsTB) ;
		}

		/// <summary>
		/// Rewrites the text in invariant form when focus leaves. For example, 5 is shown as "5",
		/// without the "+" that the designer text starts with.
		/// </summary>
		private void ValidateNumberTextBox(TextBox tb)
		{
			// okBtn_Click parses each box with the same call and the same 0.0 default. Pressing
			// Enter uses the accept button and may not move focus, so the stored value does not
			// depend on Leave having run.
			double dVal = Helper.StringToDouble(tb.Text, 0.0) ;
			tb.Text = dVal.ToString(CultureInfo.InvariantCulture) ;
		}

		private void helpBtn_Click(object sender, System.EventArgs e)
		{
			// The page key is a fixed string that both the Help button and F1 reach.
			m_services.ShowBuiltInHelpPage(
							"FilesAndFoldersModule_TouchActionDlg") ;
		}

		private void TouchActionDlg_HelpRequested(object sender,
					System.Windows.Forms.HelpEventArgs hlpevent)
		{
			// Marking the event handled stops it from going to the parent. F1 then opens the same
			// page as the Help button.
			hlpevent.Handled = true ;
			// InvokeOnClick raises helpBtn's Click event, so both paths run helpBtn_Click and rely
			// on m_services.
			this.InvokeOnClick(helpBtn, new EventArgs()) ;
		}

		private void incomingFileSetRB_CheckedChanged(object sender, System.EventArgs e)
		{
			OnSourceTypeChanged() ;
		}

		private void sourceFilesRB_CheckedChanged(object sender, System.EventArgs e)
		{
			OnSourceTypeChanged() ;
		}

		/// <summary>
		/// Runs for both radio buttons because each raises CheckedChanged. If neither is ever
		/// checked, the control keeps its designer state and stays enabled.
		/// </summary>
		private void OnSourceTypeChanged()
		{
			// The list of files is editable only when "These files" is chosen.
			sourceFileSetUC.Enabled = sourceFilesRB.Checked ;
		}

		/// <summary>
		/// While the items list has focus, Enter is not used to press OK.
		/// </summary>
		void IFileSetControlContainer.OnItemsListEnter()
		{
			this.AcceptButton = null ;
		}

		void IFileSetControlContainer.OnItemsListLeave()
		{
			// OK becomes the accept button again once focus leaves the list.
			this.AcceptButton = okBtn ;
		}

		/// <summary>
		/// Makes no change to the dialog passed in and returns true.
		/// </summary>
		bool IFileSetControlContainer.OnAddFiles(
					System.Windows.Forms.OpenFileDialog openFileDialog)
		{
			/*
			 * Can be used to control the appearance of the "Add Files"
			 * dialog box.
			 */
			return true ;
		}

		/// <summary>
		/// Returns true without touching the folder dialog.
		/// </summary>
		bool IFileSetControlContainer.OnAddFolder(
					System.Windows.Forms.FolderBrowserDialog folderBrowserDialog)
		{
			/*
			 * Can be used to control the appearance of the "Add Folder"
			 * dialog box.
			 */
			return true ;
		}


		/// <summary>
		/// Clean up any resources being used.
		/// </summary>
		protected override void Dispose( bool disposing )
		{
			// Managed components are released only when disposing is true, not when called from a
			// finalizer.
			if( disposing )
			{
				if (components != null)
				{
					components.Dispose();
				}
			}
			// The base Form.Dispose disposes the child controls, including sourceFileSetUC.
			base.Dispose( disposing );
		}

		#region Windows Form Designer generated code
		/// <summary>
		/// Required method for Designer support - do not modify 
		/// the contents of this method with the code editor.
		/// </summary>
		private void InitializeComponent()
		{
			System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(TouchActionDlg));
			this.groupBox2 = new System.Windows.Forms.GroupBox();
			this.groupBox3 = new System.Windows.Forms.GroupBox();
			this.secondsLabel = new System.Windows.Forms.Label();
			this.secondsTB = new System.Windows.Forms.TextBox();
			this.minutesLabel = new System.Windows.Forms.Label();
			this.minutesTB = new System.Windows.Forms.TextBox();
			this.hoursLabel = new System.Windows.Forms.Label();
			this.hoursTB = new System.Windows.Forms.TextBox();
			this.daysLabel = new System.Windows.Forms.Label();
			this.daysTB = new System.Windows.Forms.TextBox();
			this.changePreviousRB = new System.Windows.Forms.RadioButton();
			this.timePicker = new System.Windows.Forms.DateTimePicker();
			this.datePicker = new System.Windows.Forms.DateTimePicker();
			this.setTimeCB = new System.Windows.Forms.CheckBox();
			this.setDateCB = new System.Windows.Forms.CheckBox();
			this.setDateTimeRB = new System.Windows.Forms.RadioButton();
			this.setCurrentDateTimeRB = new System.Windows.Forms.RadioButton();
			this.touchAccessedCB = new System.Windows.Forms.CheckBox();
			this.label2 = new System.Windows.Forms.Label();
			this.touchCreatedCB = new System.Windows.Forms.CheckBox();
			this.touchModifiedCB = new System.Windows.Forms.CheckBox();
			this.ignoreFilesCB = new System.Windows.Forms.CheckBox();
			this.ignoreFoldersCB = new System.Windows.Forms.CheckBox();
			this.groupBox1 = new System.Windows.Forms.GroupBox();
			this.label1 = new System.Windows.Forms.Label();
			this.sourceFileSetUC = new Callerel.DataBatcherModuleItf.FileSetUC();
			this.incomingFileSetRB = new System.Windows.Forms.RadioButton();
			this.sourceFilesRB = new System.Windows.Forms.RadioButton();
			this.cancelBtn = new System.Windows.Forms.Button();
			this.okBtn = new System.Windows.Forms.Button();
			this.helpBtn = new System.Windows.Forms.Button();
			this.groupBox2.SuspendLayout();
			this.groupBox3.SuspendLayout();
			this.groupBox1.SuspendLayout();
			this.SuspendLayout();
			// 
			// groupBox2
			// 
			this.groupBox2.Controls.Add(this.groupBox3);
			this.groupBox2.Controls.Add(this.touchAccessedCB);
			this.groupBox2.Controls.Add(this.label2);
			this.groupBox2.Controls.Add(this.touchCreatedCB);
			this.groupBox2.Controls.Add(this.touchModifiedCB);
			this.groupBox2.Controls.Add(this.ignoreFilesCB);
			this.groupBox2.Controls.Add(this.ignoreFoldersCB);
			this.groupBox2.Location = new System.Drawing.Point(8, 301);
			this.groupBox2.Name = "groupBox2";
			this.groupBox2.Size = new System.Drawing.Size(568, 179);
			this.groupBox2.TabIndex = 1;
			this.groupBox2.TabStop = false;
			this.groupBox2.Text = "Options";
			// 
			// groupBox3
			// 
			this.groupBox3.Controls.Add(this.secondsLabel);
			this.groupBox3.Controls.Add(this.secondsTB);
			this.groupBox3.Controls.Add(this.minutesLabel);
			this.groupBox3.Controls.Add(this.minutesTB);
			this.groupBox3.Controls.Add(this.hoursLabel);
			this.groupBox3.Controls.Add(this.hoursTB);
			this.groupBox3.Controls.Add(this.daysLabel);
			this.groupBox3.Controls.Add(this.daysTB);
			this.groupBox3.Controls.Add(this.changePreviousRB);
			this.groupBox3.Controls.Add(this.timePicker);
			this.groupBox3.Controls.Add(this.datePicker);
			this.groupBox3.Controls.Add(this.setTimeCB);
			this.groupBox3.Controls.Add(this.setDateCB);
			this.groupBox3.Controls.Add(this.setDateTimeRB);
			this.groupBox3.Controls.Add(this.setCurrentDateTimeRB);
			this.groupBox3.Location = new System.Drawing.Point(16, 51);
			this.groupBox3.Name = "groupBox3";
			this.groupBox3.Size = new System.Drawing.Size(544, 117);
			this.groupBox3.TabIndex = 6;
			this.groupBox3.TabStop = false;
			this.groupBox3.Text = "Date/Time";
			// 
			// secondsLabel
			// 
			this.secondsLabel.AutoSize = true;
			this.secondsLabel.Location = new System.Drawing.Point(412, 89);
			this.secondsLabel.Name = "secondsLabel";
			this.secondsLabel.Size = new System.Drawing.Size(52, 13);
			this.secondsLabel.TabIndex = 13;
			this.secondsLabel.Text = "Seconds:";
			// 
			// secondsTB
			// 
			this.secondsTB.Location = new System.Drawing.Point(466, 86);
			this.secondsTB.MaxLength = 10;
			this.secondsTB.Name = "secondsTB";
			this.secondsTB.Size = new System.Drawing.Size(50, 20);
			this.secondsTB.TabIndex = 14;
			this.secondsTB.Text = "+0";
			this.secondsTB.Leave += new System.EventHandler(this.secondsTB_Leave);
			// 
			// minutesLabel
			// 
			this.minutesLabel.AutoSize = true;
			this.minutesLabel.Location = new System.Drawing.Point(310, 89);
			this.minutesLabel.Name = "minutesLabel";
			this.minutesLabel.Size = new System.Drawing.Size(47, 13);
			this.minutesLabel.TabIndex = 11;
			this.minutesLabel.Text = "Minutes:";
			// 
			// minutesTB
			// 
			this.minutesTB.Location = new System.Drawing.Point(359, 86);
			this.minutesTB.MaxLength = 10;
			this.minutesTB.Name = "minutesTB";
			this.minutesTB.Size = new System.Drawing.Size(50, 20);
			this.minutesTB.TabIndex = 12;
			this.minutesTB.Text = "+0";
			this.minutesTB.Leave += new System.EventHandler(this.minutesTB_Leave);
			// 
			// hoursLabel
			// 
			this.hoursLabel.AutoSize = true;
			this.hoursLabel.Location = new System.Drawing.Point(218, 89);
			this.hoursLabel.Name = "hoursLabel";
			this.hoursLabel.Size = new System.Drawing.Size(38, 13);
			this.hoursLabel.TabIndex = 9;
			this.hoursLabel.Text = "Hours:";
			// 
			// hoursTB
			// 
			this.hoursTB.Location = new System.Drawing.Point(258, 86);
			this.hoursTB.MaxLength = 10;
			this.hoursTB.Name = "hoursTB";
			this.hoursTB.Size = new System.Drawing.Size(50, 20);
			this.hoursTB.TabIndex = 10;
			this.hoursTB.Text = "+0";
			this.hoursTB.Leave += new System.EventHandler(this.hoursTB_Leave);
			// 
			// daysLabel
			// 
			this.daysLabel.AutoSize = true;
			this.daysLabel.Location = new System.Drawing.Point(129, 89);
			this.daysLabel.Name = "daysLabel";
			this.daysLabel.Size = new System.Drawing.Size(34, 13);
			this.daysLabel.TabIndex = 7;
			this.daysLabel.Text = "Days:";
			// 
			// daysTB
			// 
			this.daysTB.Location = new System.Drawing.Point(165, 86);
			this.daysTB.MaxLength = 10;
			this.daysTB.Name = "daysTB";
			this.daysTB.Size = new System.Drawing.Size(50, 20);
			this.daysTB.TabIndex = 8;
			this.daysTB.Text = "+0";
			this.daysTB.Leave += new System.EventHandler(this.daysTB_Leave);
			// 
			// changePreviousRB
			// 
			this.changePreviousRB.AutoSize = true;
			this.changePreviousRB.Location = new System.Drawing.Point(16, 66);
			this.changePreviousRB.Name = "changePreviousRB";
			this.changePreviousRB.Size = new System.Drawing.Size(223, 17);
			this.changePreviousRB.TabIndex = 6;
			this.changePreviousRB.TabStop = true;
			this.changePreviousRB.Text = "Change the pre&vious date/time as follows:";
			this.changePreviousRB.UseVisualStyleBackColor = true;
			this.changePreviousRB.CheckedChanged += new System.EventHandler(this.changePreviousRB_CheckedChanged);
			// 
			// timePicker
			// 
			this.timePicker.Format = System.Windows.Forms.DateTimePickerFormat.Time;
			this.timePicker.Location = new System.Drawing.Point(438, 41);
			this.timePicker.Name = "timePicker";
			this.timePicker.ShowUpDown = true;
			this.timePicker.Size = new System.Drawing.Size(100, 20);
			this.timePicker.TabIndex = 5;
			// 
			// datePicker
			// 
			this.datePicker.Location = new System.Drawing.Point(186, 41);
			this.datePicker.Name = "datePicker";
			this.datePicker.Size = new System.Drawing.Size(186, 20);
			this.datePicker.TabIndex = 3;
			// 
			// setTimeCB
			// 
			this.setTimeCB.AutoSize = true;
			this.setTimeCB.Location = new System.Drawing.Point(384, 44);
			this.setTimeCB.Name = "setTimeCB";
			this.setTimeCB.Size = new System.Drawing.Size(52, 17);
			this.setTimeCB.TabIndex = 4;
			this.setTimeCB.Text = "Time:";
			this.setTimeCB.UseVisualStyleBackColor = true;
			// 
			// setDateCB
			// 
			this.setDateCB.AutoSize = true;
			this.setDateCB.Location = new System.Drawing.Point(132, 44);
			this.setDateCB.Name = "setDateCB";
			this.setDateCB.Size = new System.Drawing.Size(52, 17);
			this.setDateCB.TabIndex = 2;
			this.setDateCB.Text = "Date:";
			this.setDateCB.UseVisualStyleBackColor = true;
			// 
			// setDateTimeRB
			// 
			this.setDateTimeRB.AutoSize = true;
			this.setDateTimeRB.Location = new System.Drawing.Point(16, 43);
			this.setDateTimeRB.Name = "setDateTimeRB";
			this.setDateTimeRB.Size = new System.Drawing.Size(111, 17);
			this.setDateTimeRB.TabIndex = 1;
			this.setDateTimeRB.TabStop = true;
			this.setDateTimeRB.Text = "Set t&his date/time:";
			this.setDateTimeRB.UseVisualStyleBackColor = true;
			this.setDateTimeRB.CheckedChanged += new System.EventHandler(this.setDateTimeRB_CheckedChanged);
			// 
			// setCurrentDateTimeRB
			// 
			this.setCurrentDateTimeRB.AutoSize = true;
			this.setCurrentDateTimeRB.Location = new System.Drawing.Point(16, 20);
			this.setCurrentDateTimeRB.Name = "setCurrentDateTimeRB";
			this.setCurrentDateTimeRB.Size = new System.Drawing.Size(198, 17);
			this.setCurrentDateTimeRB.TabIndex = 0;
			this.setCurrentDateTimeRB.TabStop = true;
			this.setCurrentDateTimeRB.Text = "Set the c&urrent date/time (at runtime)";
			this.setCurrentDateTimeRB.UseVisualStyleBackColor = true;
			this.setCurrentDateTimeRB.CheckedChanged += new System.EventHandler(this.setCurrentDateTimeRB_CheckedChanged);
			// 
			// touchAccessedCB
			// 
			this.touchAccessedCB.AutoSize = true;
			this.touchAccessedCB.Location = new System.Drawing.Point(481, 24);
			this.touchAccessedCB.Name = "touchAccessedCB";
			this.touchAccessedCB.Size = new System.Drawing.Size(73, 17);
			this.touchAccessedCB.TabIndex = 5;
			this.touchAccessedCB.Text = "&Accessed";
			this.touchAccessedCB.UseVisualStyleBackColor = true;
			// 
			// label2
			// 
			this.label2.AutoSize = true;
			this.label2.Location = new System.Drawing.Point(223, 25);
			this.label2.Name = "label2";
			this.label2.Size = new System.Drawing.Size(111, 13);
			this.label2.TabIndex = 2;
			this.label2.Text = "Date/Times to modify:";
			// 
			// touchCreatedCB
			// 
			this.touchCreatedCB.AutoSize = true;
			this.touchCreatedCB.Location = new System.Drawing.Point(412, 24);
			this.touchCreatedCB.Name = "touchCreatedCB";
			this.touchCreatedCB.Size = new System.Drawing.Size(63, 17);
			this.touchCreatedCB.TabIndex = 4;
			this.touchCreatedCB.Text = "&Created";
			this.touchCreatedCB.UseVisualStyleBackColor = true;
			// 
			// touchModifiedCB
			// 
			this.touchModifiedCB.AutoSize = true;
			this.touchModifiedCB.Location = new System.Drawing.Point(340, 24);
			this.touchModifiedCB.Name = "touchModifiedCB";
			this.touchModifiedCB.Size = new System.Drawing.Size(66, 17);
			this.touchModifiedCB.TabIndex = 3;
			this.touchModifiedCB.Text = "Mo&dified";
			this.touchModifiedCB.UseVisualStyleBackColor = true;
			// 
			// ignoreFilesCB
			// 
			this.ignoreFilesCB.AutoSize = true;
			this.ignoreFilesCB.Location = new System.Drawing.Point(16, 24);
			this.ignoreFilesCB.Name = "ignoreFilesCB";
			this.ignoreFilesCB.Size = new System.Drawing.Size(80, 17);
			this.ignoreFilesCB.TabIndex = 0;
			this.ignoreFilesCB.Text = "Igno&re Files";
			// 
			// ignoreFoldersCB
			// 
			this.ignoreFoldersCB.AutoSize = true;
			this.ignoreFoldersCB.Location = new System.Drawing.Point(104, 24);
			this.ignoreFoldersCB.Name = "ignoreFoldersCB";
			this.ignoreFoldersCB.Size = new System.Drawing.Size(93, 17);
			this.ignoreFoldersCB.TabIndex = 1;
			this.ignoreFoldersCB.Text = "Ignor&e Folders";
			// 
			// groupBox1
			// 
			this.groupBox1.Controls.Add(this.label1);
			this.groupBox1.Controls.Add(this.sourceFileSetUC);
			this.groupBox1.Controls.Add(this.incomingFileSetRB);
			this.groupBox1.Controls.Add(this.sourceFilesRB);
			this.groupBox1.Location = new System.Drawing.Point(8, 8);
			this.groupBox1.Name = "groupBox1";
			this.groupBox1.Size = new System.Drawing.Size(568, 287);
			this.groupBox1.TabIndex = 0;
			this.groupBox1.TabStop = false;
			this.groupBox1.Text = "Files to touch";
			// 
			// label1
			// 
			this.label1.Location = new System.Drawing.Point(16, 248);
			this.label1.Name = "label1";
			this.label1.Size = new System.Drawing.Size(544, 34);
			this.label1.TabIndex = 3;
			this.label1.Text = resources.GetString("label1.Text");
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
			this.cancelBtn.Location = new System.Drawing.Point(408, 486);
			this.cancelBtn.Name = "cancelBtn";
			this.cancelBtn.Size = new System.Drawing.Size(80, 24);
			this.cancelBtn.TabIndex = 3;
			this.cancelBtn.Text = "Cancel";
			// 
			// okBtn
			// 
			this.okBtn.DialogResult = System.Windows.Forms.DialogResult.OK;
			this.okBtn.Location = new System.Drawing.Point(320, 486);
			this.okBtn.Name = "okBtn";
			this.okBtn.Size = new System.Drawing.Size(80, 24);
			this.okBtn.TabIndex = 2;
			this.okBtn.Text = "OK";
			this.okBtn.Click += new System.EventHandler(this.okBtn_Click);
			// 
			// helpBtn
			// 
			this.helpBtn.Location = new System.Drawing.Point(496, 486);
			this.helpBtn.Name = "helpBtn";
			this.helpBtn.Size = new System.Drawing.Size(80, 24);
			this.helpBtn.TabIndex = 4;
			this.helpBtn.Text = "Help";
			this.helpBtn.Click += new System.EventHandler(this.helpBtn_Click);
			// 
			// TouchActionDlg
			// 
			this.AcceptButton = this.okBtn;
			this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
			this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
			this.CancelButton = this.cancelBtn;
			this.ClientSize = new System.Drawing.Size(584, 519);
			this.Controls.Add(this.cancelBtn);
			this.Controls.Add(this.okBtn);
			this.Controls.Add(this.helpBtn);
			this.Controls.Add(this.groupBox2);
			this.Controls.Add(this.groupBox1);
			this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog;
			this.MaximizeBox = false;
			this.MinimizeBox = false;
			this.Name = "TouchActionDlg";
			this.ShowInTaskbar = false;
			this.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent;
			this.Text = "Touch Files";
			this.HelpRequested += new System.Windows.Forms.HelpEventHandler(this.TouchActionDlg_HelpRequested);
			this.Load += new System.EventHandler(this.TouchActionDlg_Load);
			this.groupBox2.ResumeLayout(false);
			this.groupBox2.PerformLayout();
			this.groupBox3.ResumeLayout(false);
			this.groupBox3.PerformLayout();
			this.groupBox1.ResumeLayout(false);
			this.ResumeLayout(false);

		}
		#endregion
	}
}
