Option Strict On

Imports System.ComponentModel
Imports Callerel.DataBatcherModuleItf


Partial Friend Class ConfigDlg : Inherits System.Windows.Forms.Form

  Public Sub New()
    MyBase.New()
    InitializeComponent()
  End Sub

  Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
    If disposing AndAlso components IsNot Nothing Then
      components.Dispose()
    End If
    MyBase.Dispose(disposing)
  End Sub

  Private components As System.ComponentModel.IContainer
  Friend WithEvents groupBox2 As System.Windows.Forms.GroupBox
  Friend WithEvents label2 As System.Windows.Forms.Label
  Friend WithEvents sourceFileSetUC As Callerel.DataBatcherModuleItf.FileSetUC
  Friend WithEvents incomingFileSetRB As System.Windows.Forms.RadioButton
  Friend WithEvents sourceFilesRB As System.Windows.Forms.RadioButton
  Friend WithEvents cancelBtn As System.Windows.Forms.Button
  Friend WithEvents okBtn As System.Windows.Forms.Button
  Friend WithEvents helpBtn As System.Windows.Forms.Button
  Friend WithEvents configGB As System.Windows.Forms.GroupBox
  Friend WithEvents GroupBox1 As System.Windows.Forms.GroupBox
  Friend WithEvents Label1 As System.Windows.Forms.Label
  Friend WithEvents convertToCombo As System.Windows.Forms.ComboBox
  Friend WithEvents Label3 As System.Windows.Forms.Label
  Friend WithEvents writeToSourceFolderCB As System.Windows.Forms.CheckBox
  Friend WithEvents destinationPathTB As System.Windows.Forms.TextBox
  Friend WithEvents browseBtn As System.Windows.Forms.Button
  Friend WithEvents infoProvider1 As System.Windows.Forms.ErrorProvider
  Friend WithEvents jpegExtensionCombo As System.Windows.Forms.ComboBox
  Friend WithEvents destFolderLabel As System.Windows.Forms.Label

  #Region "Windows Form Designer generated code "
  <System.Diagnostics.DebuggerStepThrough()> _
  Private Sub InitializeComponent()
		Dim resources As System.Resources.ResourceManager = New System.Resources.ResourceManager(GetType(ConfigDlg))
		Me.groupBox2 = New System.Windows.Forms.GroupBox
		Me.label2 = New System.Windows.Forms.Label
		Me.sourceFileSetUC = New Callerel.DataBatcherModuleItf.FileSetUC
		Me.incomingFileSetRB = New System.Windows.Forms.RadioButton
		Me.sourceFilesRB = New System.Windows.Forms.RadioButton
		Me.cancelBtn = New System.Windows.Forms.Button
		Me.okBtn = New System.Windows.Forms.Button
		Me.helpBtn = New System.Windows.Forms.Button
		Me.configGB = New System.Windows.Forms.GroupBox
		Me.GroupBox1 = New System.Windows.Forms.GroupBox
		Me.browseBtn = New System.Windows.Forms.Button
		Me.destinationPathTB = New System.Windows.Forms.TextBox
		Me.destFolderLabel = New System.Windows.Forms.Label
		Me.writeToSourceFolderCB = New System.Windows.Forms.CheckBox
		Me.jpegExtensionCombo = New System.Windows.Forms.ComboBox
		Me.Label3 = New System.Windows.Forms.Label
		Me.convertToCombo = New System.Windows.Forms.ComboBox
		Me.Label1 = New System.Windows.Forms.Label
		Me.infoProvider1 = New System.Windows.Forms.ErrorProvider
		Me.groupBox2.SuspendLayout()
		Me.configGB.SuspendLayout()
		Me.GroupBox1.SuspendLayout()
		Me.SuspendLayout()
		'
		'groupBox2
		'
		Me.groupBox2.Controls.Add(Me.label2)
		Me.groupBox2.Controls.Add(Me.sourceFileSetUC)
		Me.groupBox2.Controls.Add(Me.incomingFileSetRB)
		Me.groupBox2.Controls.Add(Me.sourceFilesRB)
		Me.groupBox2.Location = New System.Drawing.Point(16, 16)
		Me.groupBox2.Name = "groupBox2"
		Me.groupBox2.Size = New System.Drawing.Size(568, 288)
		Me.groupBox2.TabIndex = 1
		Me.groupBox2.TabStop = False
		Me.groupBox2.Text = "Source Files"
		'
		'label2
		'
		Me.label2.Location = New System.Drawing.Point(16, 240)
		Me.label2.Name = "label2"
		Me.label2.Size = New System.Drawing.Size(544, 40)
		Me.label2.TabIndex = 3
		Me.label2.Text = "Specify individual image files, or wildcard specifications for multiple files.  A" & _
		" wildcard's 'Include Subfolders' setting dictates whether subfolders are also se" & _
		"arched for files.  Supported image types are BMP, GIF, JPEG, PNG and TIFF."
		'
		'sourceFileSetUC
		'
		Me.sourceFileSetUC.AddFilesButtonEnabled = True
		Me.sourceFileSetUC.AddFolderButtonEnabled = True
		Me.sourceFileSetUC.AddFullPathnames = True
		Me.sourceFileSetUC.AllowDuplicates = True
		Me.sourceFileSetUC.FileSetControlContainer = Nothing
		Me.sourceFileSetUC.Location = New System.Drawing.Point(104, 40)
		Me.sourceFileSetUC.MessageBoxCaption = "DataBatcher"
		Me.sourceFileSetUC.Name = "sourceFileSetUC"
		Me.sourceFileSetUC.OpenFileDialogCheckFileExists = False
		Me.sourceFileSetUC.OpenFileDialogCheckPathExists = False
		Me.sourceFileSetUC.OpenFileDialogDereferenceLinks = True
		Me.sourceFileSetUC.OpenFileDialogFilter = "All Files (*.*)|*.*"
		Me.sourceFileSetUC.OpenFileDialogFilterIndex = 1
		Me.sourceFileSetUC.OpenFileDialogTitle = "Add File Pathname(s)"
		Me.sourceFileSetUC.RetainOpenFileDialogFilterIndex = False
		Me.sourceFileSetUC.Size = New System.Drawing.Size(456, 200)
		Me.sourceFileSetUC.TabIndex = 2
		Me.sourceFileSetUC.UseSpecialFolderPathnames = False
		'
		'incomingFileSetRB
		'
		Me.incomingFileSetRB.Location = New System.Drawing.Point(16, 16)
		Me.incomingFileSetRB.Name = "incomingFileSetRB"
		Me.incomingFileSetRB.Size = New System.Drawing.Size(256, 20)
		Me.incomingFileSetRB.TabIndex = 0
		Me.incomingFileSetRB.Text = "Files &supplied by the previous step in the job"
		'
		'sourceFilesRB
		'
		Me.sourceFilesRB.Location = New System.Drawing.Point(16, 40)
		Me.sourceFilesRB.Name = "sourceFilesRB"
		Me.sourceFilesRB.Size = New System.Drawing.Size(88, 20)
		Me.sourceFilesRB.TabIndex = 1
		Me.sourceFilesRB.Text = "&These files:"
		'
		'cancelBtn
		'
		Me.cancelBtn.DialogResult = System.Windows.Forms.DialogResult.Cancel
		Me.cancelBtn.Location = New System.Drawing.Point(440, 440)
		Me.cancelBtn.Name = "cancelBtn"
		Me.cancelBtn.Size = New System.Drawing.Size(80, 24)
		Me.cancelBtn.TabIndex = 6
		Me.cancelBtn.Text = "Cancel"
		'
		'okBtn
		'
		Me.okBtn.DialogResult = System.Windows.Forms.DialogResult.OK
		Me.okBtn.Location = New System.Drawing.Point(352, 440)
		Me.okBtn.Name = "okBtn"
		Me.okBtn.Size = New System.Drawing.Size(80, 24)
		Me.okBtn.TabIndex = 5
		Me.okBtn.Text = "OK"
		'
		'helpBtn
		'
		Me.helpBtn.Location = New System.Drawing.Point(528, 440)
		Me.helpBtn.Name = "helpBtn"
		Me.helpBtn.Size = New System.Drawing.Size(80, 24)
		Me.helpBtn.TabIndex = 7
		Me.helpBtn.Text = "Help"
		'
		'configGB
		'
		Me.configGB.Controls.Add(Me.GroupBox1)
		Me.configGB.Controls.Add(Me.groupBox2)
		Me.configGB.Location = New System.Drawing.Point(8, 8)
		Me.configGB.Name = "configGB"
		Me.configGB.Size = New System.Drawing.Size(600, 424)
		Me.configGB.TabIndex = 8
		Me.configGB.TabStop = False
		Me.configGB.Text = "Configuration"
		'
		'GroupBox1
		'
		Me.GroupBox1.Controls.Add(Me.browseBtn)
		Me.GroupBox1.Controls.Add(Me.destinationPathTB)
		Me.GroupBox1.Controls.Add(Me.destFolderLabel)
		Me.GroupBox1.Controls.Add(Me.writeToSourceFolderCB)
		Me.GroupBox1.Controls.Add(Me.jpegExtensionCombo)
		Me.GroupBox1.Controls.Add(Me.Label3)
		Me.GroupBox1.Controls.Add(Me.convertToCombo)
		Me.GroupBox1.Controls.Add(Me.Label1)
		Me.GroupBox1.Location = New System.Drawing.Point(16, 312)
		Me.GroupBox1.Name = "GroupBox1"
		Me.GroupBox1.Size = New System.Drawing.Size(568, 104)
		Me.GroupBox1.TabIndex = 2
		Me.GroupBox1.TabStop = False
		Me.GroupBox1.Text = "Target"
		'
		'browseBtn
		'
		Me.browseBtn.Location = New System.Drawing.Point(536, 71)
		Me.browseBtn.Name = "browseBtn"
		Me.browseBtn.Size = New System.Drawing.Size(24, 23)
		Me.browseBtn.TabIndex = 7
		Me.browseBtn.Text = "..."
		'
		'destinationPathTB
		'
		Me.destinationPathTB.Location = New System.Drawing.Point(112, 72)
		Me.destinationPathTB.Name = "destinationPathTB"
		Me.destinationPathTB.Size = New System.Drawing.Size(400, 20)
		Me.destinationPathTB.TabIndex = 6
		Me.destinationPathTB.Text = ""
		'
		'destFolderLabel
		'
		Me.destFolderLabel.Location = New System.Drawing.Point(16, 72)
		Me.destFolderLabel.Name = "destFolderLabel"
		Me.destFolderLabel.Size = New System.Drawing.Size(96, 20)
		Me.destFolderLabel.TabIndex = 5
		Me.destFolderLabel.Text = "&Destination folder:"
		Me.destFolderLabel.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
		'
		'writeToSourceFolderCB
		'
		Me.writeToSourceFolderCB.Location = New System.Drawing.Point(16, 48)
		Me.writeToSourceFolderCB.Name = "writeToSourceFolderCB"
		Me.writeToSourceFolderCB.Size = New System.Drawing.Size(280, 24)
		Me.writeToSourceFolderCB.TabIndex = 4
		Me.writeToSourceFolderCB.Text = "&Write each converted file to the source file's folder"
		'
		'jpegExtensionCombo
		'
		Me.jpegExtensionCombo.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
		Me.jpegExtensionCombo.Items.AddRange(New Object() {".jpg", ".jpeg"})
		Me.jpegExtensionCombo.Location = New System.Drawing.Point(440, 24)
		Me.jpegExtensionCombo.Name = "jpegExtensionCombo"
		Me.jpegExtensionCombo.Size = New System.Drawing.Size(72, 21)
		Me.jpegExtensionCombo.TabIndex = 3
		'
		'Label3
		'
		Me.Label3.Location = New System.Drawing.Point(352, 24)
		Me.Label3.Name = "Label3"
		Me.Label3.Size = New System.Drawing.Size(88, 20)
		Me.Label3.TabIndex = 2
		Me.Label3.Text = "JPEG e&xtension:"
		Me.Label3.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
		'
		'convertToCombo
		'
		Me.convertToCombo.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
		Me.convertToCombo.Items.AddRange(New Object() {"Windows Bitmap (.bmp)", "Graphics Interchange Format (.gif)", "Joint Photographic Experts Group (.jpg or .jpeg)", "Portable Network Graphics (.png)", "Tagged Image File Format (.tiff)"})
		Me.convertToCombo.Location = New System.Drawing.Point(80, 24)
		Me.convertToCombo.Name = "convertToCombo"
		Me.convertToCombo.Size = New System.Drawing.Size(248, 21)
		Me.convertToCombo.TabIndex = 1
		'
		'Label1
		'
		Me.Label1.Location = New System.Drawing.Point(16, 24)
		Me.Label1.Name = "Label1"
		Me.Label1.Size = New System.Drawing.Size(64, 20)
		Me.Label1.TabIndex = 0
		Me.Label1.Text = "&Convert to:"
		Me.Label1.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
		'
		'infoProvider1
		'
		Me.infoProvider1.BlinkStyle = System.Windows.Forms.ErrorBlinkStyle.NeverBlink
		Me.infoProvider1.ContainerControl = Me
		Me.infoProvider1.Icon = CType(resources.GetObject("infoProvider1.Icon"), System.Drawing.Icon)
		'
		'ConfigDlg
		'
		Me.AcceptButton = Me.okBtn
		Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
		Me.CancelButton = Me.cancelBtn
		Me.ClientSize = New System.Drawing.Size(618, 473)
		Me.Controls.Add(Me.configGB)
		Me.Controls.Add(Me.cancelBtn)
		Me.Controls.Add(Me.okBtn)
		Me.Controls.Add(Me.helpBtn)
		Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
		Me.MaximizeBox = False
		Me.MinimizeBox = False
		Me.Name = "ConfigDlg"
		Me.ShowInTaskbar = False
		Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
		Me.Text = "Image Conversion Module"
		Me.groupBox2.ResumeLayout(False)
		Me.configGB.ResumeLayout(False)
		Me.GroupBox1.ResumeLayout(False)
		Me.ResumeLayout(False)

	End Sub
  #End Region

End Class
