' Configuration dialog for an image conversion step. SetData takes the stored XML, step name, step
' number and services, and parses the XML into a StepConfigSettings. It gives a clone of the
' source file set to the file set control, then the Load handler copies the settings into the
' controls. The OK handler builds a new settings object from the controls and serializes it into
' m_newConfigXML, which the caller reads through GetData, so SetData must run before the form
' loads. The class also serves as the file set control's container, supplying the Add Files
' filters and switching the Enter-key default button.
Option Strict On

Imports System.ComponentModel
Imports Callerel.DataBatcherModuleItf


Partial Friend Class ConfigDlg
	Implements Callerel.DataBatcherModuleItf.IFileSetControlContainer

  #Region "Implementation"
  Private m_configXML As String
  Private m_stepName As String
  Private m_stepNumber As Integer
  Private m_services As Callerel.DataBatcherModuleItf.IModuleConfigServices
  ''' <summary>
  ''' Replaced in SetData and read by the Load handler; the OK handler never writes back to it.
  ''' </summary>
  Private m_configSettings As New StepConfigSettings
  ''' <summary>
  ''' In this part of the class it is assigned only in okBtn_Click, so GetData returns whatever that
  ''' handler last produced.
  ''' </summary>
  Private m_newConfigXML As String
  #End Region

  Public Sub SetData( _
    ByVal configXML As String, _
    ByVal stepName As String, _
    ByVal stepNumber As Integer, _
    ByVal services As Callerel.DataBatcherModuleItf.IModuleConfigServices _
    )
    m_configXML = configXML
    m_stepName = stepName
    m_stepNumber = stepNumber
    m_services = services

    'Parse the XML config settings into a settings object
    m_configSettings = New StepConfigSettings
    Try
      ' An empty string keeps the defaults; a Nothing string throws here inside the Try, so it
      ' also ends with the defaults.
      If (m_configXML.Length > 0) Then
        m_configSettings.Load(m_configXML)
      End If
    Catch
      ' A partly loaded object is discarded, so a bad XML string yields all defaults rather than a
      ' mix of values.
      m_configSettings = New StepConfigSettings
    End Try

    'Populate the form.
    'A copy of the file set is given to the file set control, because any edits to it are discarded if the dialog box is cancelled.
    Dim srcFileSet As Callerel.DataBatcherModuleItf.FileSet = m_configSettings.SourceFileSet.Clone()
    ' The clone starts out marked unmodified, so only edits made in this dialog count as changes.
    srcFileSet.Modified = False
    sourceFileSetUC.UseFileSet(srcFileSet)
    ' Registering Me makes the control call back into OnAddFiles, OnAddFolder, OnItemsListEnter
    ' and OnItemsListLeave.
    sourceFileSetUC.FileSetControlContainer = Me  'Specify this class as the container.
    sourceFileSetUC.MessageBoxCaption = "Image Conversion Module"
    sourceFileSetUC.AddFolderButtonEnabled = False
    sourceFileSetUC.RetainOpenFileDialogFilterIndex = True
  End Sub

  Public Sub GetData(ByRef newConfigXML As String)
    newConfigXML = m_newConfigXML
  End Sub

  Private Sub ConfigDlg_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
    'Title the configuration group box
    If (m_stepName.Length = 0) Then
      ' With an empty name, step 3 is titled "Configuration of step number 3".
      configGB.Text = String.Format(System.Globalization.CultureInfo.CurrentCulture, "Configuration of step number {0}", m_stepNumber)
    Else
      configGB.Text = String.Format(System.Globalization.CultureInfo.CurrentCulture, "Configuration of '{0}', step number {1}", m_stepName, m_stepNumber)
    End If

    'Help tip
    infoProvider1.SetError(destinationPathTB, "If the folder name starts with %My Documents% or %Desktop%, then it will be resolved to the corresponding physical folder at run-time." & ControlChars.CrLf & _
      "If the folder name is relative, it will be taken as being relative to the job's Work Folder.")

    'Data source
    If (m_configSettings.SourceIncomingFileSet) Then
      ' Changing Checked raises CheckedChanged, which runs OnSourceTypeChanged and sets whether
      ' the file set control is enabled.
      incomingFileSetRB.Checked = True
    Else
      sourceFilesRB.Checked = True
    End If

    'Format for target file set
    Select Case m_configSettings.TargetFormat
      ' These indexes must match the mapping in okBtn_Click; a format that is not listed leaves
      ' the combo's current selection unchanged.
      Case ModuleImageFormat.BMP
        convertToCombo.SelectedIndex = 0
      Case ModuleImageFormat.GIF
        convertToCombo.SelectedIndex = 1
      Case ModuleImageFormat.JPEG
        convertToCombo.SelectedIndex = 2
      Case ModuleImageFormat.PNG
        convertToCombo.SelectedIndex = 3
      Case ModuleImageFormat.TIFF
        convertToCombo.SelectedIndex = 4
    End Select

    'JPEG filename extension
    Select Case m_configSettings.JpegExtension
      Case JpegExtension.Jpg
        jpegExtensionCombo.SelectedIndex = 0
      Case JpegExtension.Jpeg
        jpegExtensionCombo.SelectedIndex = 1
    End Select

    'Where to write target files
    writeToSourceFolderCB.Checked = m_configSettings.OutputToSourceFolder

    'Destination folder path
    destinationPathTB.Text = m_configSettings.DestinationFolderPath
  End Sub

  Private Sub okBtn_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles okBtn.Click
    ' A fresh object is used, so any property not set from a control below keeps the
    ' StepConfigSettings default. The same applies if a combo has no selection (index -1).
    Dim newSettings As StepConfigSettings = New StepConfigSettings

    'Type of data source
    newSettings.SourceIncomingFileSet = incomingFileSetRB.Checked

    'Source file set
    newSettings.SourceFileSet = sourceFileSetUC.FileSet

    'Image format to convert to
    Select Case convertToCombo.SelectedIndex
      Case 0
        newSettings.TargetFormat = ModuleImageFormat.BMP
      Case 1
        newSettings.TargetFormat = ModuleImageFormat.GIF
      Case 2
        newSettings.TargetFormat = ModuleImageFormat.JPEG
      Case 3
        newSettings.TargetFormat = ModuleImageFormat.PNG
      Case 4
        newSettings.TargetFormat = ModuleImageFormat.TIFF
    End Select

    'JPEG filename extension
    Select Case jpegExtensionCombo.SelectedIndex
      Case 0
        newSettings.JpegExtension = JpegExtension.Jpg
      Case 1
        newSettings.JpegExtension = JpegExtension.Jpeg
    End Select

    'Where to write target files
    newSettings.OutputToSourceFolder = writeToSourceFolderCB.Checked

    'Destination folder path
    newSettings.DestinationFolderPath = destinationPathTB.Text

    'Convert the settings to XML
    m_newConfigXML = newSettings.Save()
  End Sub

  Private Sub writeToSourceFolderCB_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles writeToSourceFolderCB.CheckedChanged
    Dim writeToSourceFolder As Boolean = writeToSourceFolderCB.Checked
    ' The destination text is only disabled, not cleared, so okBtn_Click still saves it.
    destFolderLabel.Enabled = Not writeToSourceFolder
    destinationPathTB.Enabled = Not writeToSourceFolder
    browseBtn.Enabled = Not writeToSourceFolder
  End Sub

  Private Sub browseBtn_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles browseBtn.Click
    Dim folderBrowserDlg As New FolderBrowserDialog
    Try
      folderBrowserDlg.Description = "Specify the folder into which the converted files will be written"

      'Starting location is the current directory.
      Try
        ' Reading CurrentDirectory can throw, in which case the dialog starts at the fixed root
        ' path instead.
        folderBrowserDlg.SelectedPath = System.Environment.CurrentDirectory
      Catch
        folderBrowserDlg.SelectedPath = "C:\"
      End Try

      'Browse for the folder
      Dim result As DialogResult = folderBrowserDlg.ShowDialog(Me)
      ' Only Cancel counts as no choice; any other result takes SelectedPath.
      If (result = DialogResult.Cancel) Then Return 'No folder has been selected.

      'Update the folder box's contents
      destinationPathTB.Text = folderBrowserDlg.SelectedPath
    Finally
      ' The Finally block also runs on the early Return, so the dialog is disposed on every path.
      folderBrowserDlg.Dispose()
    End Try
  End Sub

  Private Sub helpBtn_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles helpBtn.Click
    m_services.ShowBuiltInHelpPage("ImageConversionModule_ConfigDlg")
  End Sub

  Private Sub ConfigDlg_HelpRequested(ByVal sender As Object, ByVal hlpevent As System.Windows.Forms.HelpEventArgs) Handles MyBase.HelpRequested
    ' Marking the event handled stops default help processing, and F1 then opens the same built-in
    ' page as the Help button.
    hlpevent.Handled = True
    InvokeOnClick(helpBtn, New EventArgs)
  End Sub

  Private Sub incomingFileSetRB_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles incomingFileSetRB.CheckedChanged
    OnSourceTypeChanged()
  End Sub

  Private Sub sourceFilesRB_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles sourceFilesRB.CheckedChanged
    OnSourceTypeChanged()
  End Sub

  Private Sub OnSourceTypeChanged()
    ' Both radio handlers call this, so the file set is editable only when explicit source files
    ' are chosen.
    sourceFileSetUC.Enabled = sourceFilesRB.Checked
  End Sub

  Public Function OnAddFiles(ByVal openFileDialog As System.Windows.Forms.OpenFileDialog) As Boolean Implements Callerel.DataBatcherModuleItf.IFileSetControlContainer.OnAddFiles
    'Set filters for the Add Files dialog box
    With openFileDialog
      ' The entries are ordered as type-specific filters first, then a combined image filter, then
      ' all files, and the control is set to keep the chosen filter index between openings.
      .Filter = _
        "Windows Bitmap Files (*.bmp)|*.bmp|" & _
        "Graphics Interchange Format Files (*.gif)|*.gif|" & _
        "JPEG Files (*.jpg; *.jpeg)|*.jpg;*.jpeg|" & _
        "Portable Network Graphics Files (*.png)|*.png|" & _
        "Tagged Image File Format Files (*.tiff)|*.tiff|" & _
        "All Image Files (*.bmp; *.gif; *.jpg; *.jpeg; *.png; *.tiff)|*.bmp;*.gif;*.jpg;*.jpeg;*.png;*.tiff|" & _
        "All Files (*.*)|*.*"
    End With

    Return True
  End Function

  Public Function OnAddFolder(ByVal folderBrowserDialog As System.Windows.Forms.FolderBrowserDialog) As Boolean Implements Callerel.DataBatcherModuleItf.IFileSetControlContainer.OnAddFolder
    ' No changes are made here, and the Add Folder button is disabled in SetData.
    Return True
  End Function

  Public Sub OnItemsListEnter() Implements Callerel.DataBatcherModuleItf.IFileSetControlContainer.OnItemsListEnter
    ' Without an AcceptButton, pressing Enter in the list does not close the dialog through OK;
    ' OnItemsListLeave restores okBtn.
    AcceptButton = Nothing
  End Sub

  Public Sub OnItemsListLeave() Implements Callerel.DataBatcherModuleItf.IFileSetControlContainer.OnItemsListLeave
    AcceptButton = okBtn
  End Sub
End Class
