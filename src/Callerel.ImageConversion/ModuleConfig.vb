Imports System.Windows.Forms
Imports Callerel.DataBatcherModuleItf

''' <summary>
''' Step-editor side of the module. It shares its Id, name and version with the runtime class
''' through ModuleIdentity.
''' </summary>
Friend Class ModuleConfig : Inherits ModuleIdentity : Implements IModuleConfig

#Region "IModuleConfig members"
  ' The Icon32ResourceName and Icon16ResourceName properties provide the names of
  ' 32-by-32-pixel and 16-by-16-pixel icons to use to represent this module.
  '
  ' A module can't provide its own icons, because the DLL containing the IModuleConfig
  ' interface might be called on in contexts in which loading icons would be
  ' problematic.  Instead, the module's icons are loaded by the step editor application
  ' along with the rest of the step editor's resources.

  ReadOnly Property Icon32ResourceName() As String Implements Callerel.DataBatcherModuleItf.IModuleConfig.Icon32ResourceName
    Get
      Return "Callerel.ImageConversion.ImageConversion_Icon32.gif"
    End Get
  End Property

  ReadOnly Property Icon16ResourceName() As String Implements Callerel.DataBatcherModuleItf.IModuleConfig.Icon16ResourceName
    Get
      Return "Callerel.ImageConversion.ImageConversion_Icon16.gif"
    End Get
  End Property

  ReadOnly Property SupportsStepConfiguration() As Boolean Implements Callerel.DataBatcherModuleItf.IModuleConfig.SupportsStepConfiguration
    Get
      Return True
    End Get
  End Property

  ReadOnly Property SupportsStaticConfiguration() As Boolean Implements Callerel.DataBatcherModuleItf.IModuleConfig.SupportsStaticConfiguration
    Get
      Return False
    End Get
  End Property

  ReadOnly Property SupportsAboutBox() As Boolean Implements Callerel.DataBatcherModuleItf.IModuleConfig.SupportsAboutBox
    Get
      Return True
    End Get
  End Property

  ''' <summary>
  ''' Returns the edited configuration XML when the user presses OK. Returns Nothing when the
  ''' dialog is cancelled. The dialog is disposed on both paths.
  ''' </summary>
  Public Function ShowStepConfiguration( _
                   ByVal configXml As String, _
                   ByVal stepName As String, _
                   ByVal stepNumber As Integer, _
                   ByVal services As IModuleConfigServices _
                   ) As String Implements Callerel.DataBatcherModuleItf.IModuleConfig.ShowStepConfiguration
    Dim configDialog As ConfigDlg = New ConfigDlg
    Try
      configDialog.SetData(configXml, stepName, stepNumber, services)
      If configDialog.ShowDialog = DialogResult.OK Then
        Dim newConfigXml As String = ""
        configDialog.GetData(newConfigXml)
        Return newConfigXml
      Else
        ' Nothing marks a cancel. An empty string would be a real configuration, because Load
        ' turns it into the default state.
        Return Nothing
      End If
    Finally
      configDialog.Dispose()
    End Try
  End Function

  ''' <summary>
  ''' Never throws. Unreadable XML or any other failure yields False.
  ''' </summary>
  Public Function FindInStepConfiguration( _
                   ByVal searchText As String, _
                   ByVal configXml As String, _
                   ByVal services As IModuleConfigServices _
                   ) As Boolean Implements Callerel.DataBatcherModuleItf.IModuleConfig.FindInStepConfiguration
    Try
      ' Or evaluates both sides. A Nothing search text therefore raises on .Length and reaches
      ' the Catch, which also returns False.
      If searchText = Nothing Or searchText.Length = 0 Then
        Return False  ' Empty search strings are never found.
      End If

      Dim stepConfig As StepConfigSettings = New StepConfigSettings
      stepConfig.Load(configXml)
      Return stepConfig.Find(searchText)
    Catch
      Return False
    End Try
  End Function

  Public Sub ShowStaticConfiguration(ByVal services As IModuleConfigServices) Implements Callerel.DataBatcherModuleItf.IModuleConfig.ShowStaticConfiguration
  End Sub

  Public Sub ShowAboutBox(ByVal services As IModuleConfigServices) Implements Callerel.DataBatcherModuleItf.IModuleConfig.ShowAboutBox
    Dim aboutDialog As AboutDlg = New AboutDlg
    Try
      ' Version comes from ModuleIdentity, so the About box matches the runtime's reported
      ' version.
      aboutDialog.SetData(Version)
      aboutDialog.ShowDialog()
    Finally
      aboutDialog.Dispose()
    End Try
  End Sub

  Public Sub Dispose() Implements Callerel.DataBatcherModuleItf.IModuleConfig.Dispose
    ' This module stores no unmanaged resources.
  End Sub
#End Region

End Class
