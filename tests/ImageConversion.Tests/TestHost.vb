Imports Callerel.DataBatcherModuleItf

' The dialogs run on the test thread, one test at a time.
<Assembly: Xunit.CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Loads the module from bin/ the way the engine does, and runs its dialogs.
''' </summary>
Friend Module TestHost

  ''' <summary>
  ''' Walks up from the test's base folder to the folder holding DataBatcher.slnx and returns its
  ''' bin subfolder, where the built module is loaded from. If no ancestor holds that file,
  ''' GetDirectoryName eventually returns Nothing and Path.Combine throws ArgumentNullException.
  ''' </summary>
  Public ReadOnly Property BinFolder() As String
    Get
      Dim folder As String = AppDomain.CurrentDomain.BaseDirectory
      Do Until File.Exists(Path.Combine(folder, "DataBatcher.slnx"))
        folder = Path.GetDirectoryName(folder)
      Loop
      Return Path.Combine(folder, "bin")
    End Get
  End Property

  Public Function NewTempFolder() As String
    ' The GUID in N format, 32 hex digits without dashes, makes each folder name unique, so tests
    ' never see one another's files.
    Dim folder As String = Path.Combine(Path.GetTempPath(), "ictests-" & Guid.NewGuid().ToString("N"))
    Directory.CreateDirectory(folder)
    Return folder
  End Function

  ''' <summary>
  ''' Each call returns a freshly initialized loader, so no module instance is shared between calls.
  ''' </summary>
  Public Function NewLoader() As PluginModuleLoader
    Dim pathname As String = Path.Combine(BinFolder, "Callerel.ImageConversion.dll")
    Dim loader As New PluginModuleLoader
    ' The config and runtime types come from the same assembly file. The ActivityLog passed in
    ' discards everything the loader writes.
    loader.Initialize(pathname, "Callerel.ImageConversion.ModuleConfig", pathname, "Callerel.ImageConversion.ModuleRuntime", New ActivityLog)
    Return loader
  End Function

  ''' <summary>
  ''' Creates a runtime instance for a single step and disposes it in Finally, even when ExecuteStep
  ''' throws. The result is whatever ExecuteStep returns, which is Nothing for a configuration the
  ''' module rejects.
  ''' </summary>
  Public Function RunStep(ByVal configXml As String, ByVal incoming As FileSet, ByVal services As RuntimeServices) As FileSet
    Dim runtime As IModuleRuntime = NewLoader().NewRuntimeInstance()
    Try
      Return runtime.ExecuteStep(configXml, incoming, services)
    Finally
      runtime.Dispose()
    End Try
  End Function

  ''' <summary>
  ''' Shows the step's configuration dialog; once it is visible, onShown gets it.
  ''' </summary>
  Public Function ShowStepConfiguration(ByVal configXml As String, ByVal services As ConfigServices, ByVal onShown As Action(Of Form)) As String
    ' The config instance's ShowStepConfiguration doesn't return until its dialog closes. The test
    ' can therefore reach the dialog only from an Application.Idle handler that runs inside that
    ' dialog's message loop.
    Dim config As IModuleConfig = NewLoader().NewConfigInstance()
    ' Idle fires again and again, so this flag makes onShown run just once.
    Dim done As Boolean = False
    Dim idle As EventHandler = Sub(sender, e)
                                 For Each form As Form In Application.OpenForms
                                   ' Only a visible form is handed over, so onShown can't run
                                   ' before the dialog is on screen.
                                   If Not done AndAlso form.Visible Then
                                     done = True
                                     onShown(form)
                                     ' Returning right after onShown avoids walking on through
                                     ' OpenForms after the callback may have closed the dialog.
                                     Return
                                   End If
                                 Next
                               End Sub
    AddHandler Application.Idle, idle
    Try
      Return config.ShowStepConfiguration(configXml, "Step", 3, services)
    Finally
      ' Removing the handler in Finally keeps later idle events, from this test or another, from
      ' calling a stale callback.
      RemoveHandler Application.Idle, idle
    End Try
  End Function

  Public Function Find(Of T As Control)(ByVal parent As Control, ByVal name As String) As T
    ' Searches all nested children. With no match the index throws, and a control of another type
    ' fails the cast.
    Return CType(parent.Controls.Find(name, True)(0), T)
  End Function

End Module

''' <summary>
''' The test's own engine services: everything is recorded.
''' </summary>
Friend Class RuntimeServices : Implements IModuleRuntimeServices
  ''' <summary>
  ''' Messages are kept in call order. Warnings, errors and fatal errors are prefixed with WARNING,
  ''' ERROR or FATAL and a space, so tests can match whole lines with Assert.Contains.
  ''' </summary>
  Public Log As New List(Of String)
  ''' <summary>
  ''' Returned as WorkFolderPathname; relative destinations and source patterns resolve against it.
  ''' </summary>
  Public WorkFolder As String
  ''' <summary>
  ''' Reported as TreatErrorsAsFatal; a test sets it before a run to make a configuration error end
  ''' the job.
  ''' </summary>
  Public ErrorsAreFatal As Boolean
  ''' <summary>
  ''' Set by TerminateJob and read back through IsTerminated and IsCancelledOrTerminated, so a test
  ''' can see whether the module ended the job.
  ''' </summary>
  Public Terminated As Boolean

  Public Sub New(ByVal workFolder As String)
    Me.WorkFolder = workFolder
  End Sub

  ''' <summary>
  ''' Version queries answer Nothing and registry reads return the given default, so nothing here
  ''' depends on the machine.
  ''' </summary>
  Public ReadOnly Property EngineProductVersion() As Version Implements IModuleCommonServices.EngineProductVersion
    Get
      Return Nothing
    End Get
  End Property
  Public ReadOnly Property EngineAssemblyVersion() As Version Implements IModuleCommonServices.EngineAssemblyVersion
    Get
      Return Nothing
    End Get
  End Property
  Public ReadOnly Property EngineFileVersion() As Version Implements IModuleCommonServices.EngineFileVersion
    Get
      Return Nothing
    End Get
  End Property
  Public ReadOnly Property ModuleItfProductVersion() As Version Implements IModuleCommonServices.ModuleItfProductVersion
    Get
      Return Nothing
    End Get
  End Property
  Public ReadOnly Property ModuleItfAssemblyVersion() As Version Implements IModuleCommonServices.ModuleItfAssemblyVersion
    Get
      Return Nothing
    End Get
  End Property
  Public ReadOnly Property ModuleItfFileVersion() As Version Implements IModuleCommonServices.ModuleItfFileVersion
    Get
      Return Nothing
    End Get
  End Property
  Public ReadOnly Property RegistryLocation() As String Implements IModuleCommonServices.RegistryLocation
    Get
      Return ""
    End Get
  End Property
  Public Sub SetRegistryValue(ByVal name As String, ByVal data As String) Implements IModuleCommonServices.SetRegistryValue
  End Sub
  Public Function GetRegistryValue(ByVal name As String, ByVal defaultData As String) As String Implements IModuleCommonServices.GetRegistryValue
    Return defaultData
  End Function
  ''' <summary>
  ''' Cancellation never happens, so IsCancelledOrTerminated reduces to Terminated.
  ''' </summary>
  Public ReadOnly Property IsCancelled() As Boolean Implements IModuleRuntimeServices.IsCancelled
    Get
      Return False
    End Get
  End Property
  Public ReadOnly Property IsTerminated() As Boolean Implements IModuleRuntimeServices.IsTerminated
    Get
      Return Terminated
    End Get
  End Property
  Public ReadOnly Property IsCancelledOrTerminated() As Boolean Implements IModuleRuntimeServices.IsCancelledOrTerminated
    Get
      Return Terminated
    End Get
  End Property
  Public ReadOnly Property WorkFolderPathname() As String Implements IModuleRuntimeServices.WorkFolderPathname
    Get
      Return WorkFolder
    End Get
  End Property
  Public ReadOnly Property TreatErrorsAsFatal() As Boolean Implements IModuleRuntimeServices.TreatErrorsAsFatal
    Get
      Return ErrorsAreFatal
    End Get
  End Property
  Public ReadOnly Property TreatWarningsAsFatal() As Boolean Implements IModuleRuntimeServices.TreatWarningsAsFatal
    Get
      Return False
    End Get
  End Property
  Public Sub TerminateJob() Implements IModuleRuntimeServices.TerminateJob
    Terminated = True
  End Sub
  Public Sub LogMessage(ByVal message As String) Implements IModuleRuntimeServices.LogMessage
    Log.Add(message)
  End Sub
  Public Sub LogWarningMessage(ByVal message As String) Implements IModuleRuntimeServices.LogWarningMessage
    Log.Add("WARNING " & message)
  End Sub
  Public Sub LogErrorMessage(ByVal message As String) Implements IModuleRuntimeServices.LogErrorMessage
    Log.Add("ERROR " & message)
  End Sub
  Public Sub LogFatalErrorMessage(ByVal message As String) Implements IModuleRuntimeServices.LogFatalErrorMessage
    Log.Add("FATAL " & message)
  End Sub
  ''' <summary>
  ''' Activities and progress reports are accepted and dropped; only log messages are kept.
  ''' </summary>
  Public Sub StartLogActivity(ByVal name As String) Implements IModuleRuntimeServices.StartLogActivity
  End Sub
  Public Sub EndLogActivity() Implements IModuleRuntimeServices.EndLogActivity
  End Sub
  Public Sub Progress(ByVal task As String, ByVal percentageComplete As Integer) Implements IModuleRuntimeServices.Progress
  End Sub
  Public Sub Progress(ByVal task As String) Implements IModuleRuntimeServices.Progress
  End Sub
  Public Sub Progress(ByVal percentageComplete As Integer) Implements IModuleRuntimeServices.Progress
  End Sub
End Class

''' <summary>
''' The test's own job-editor services: help pages are recorded.
''' </summary>
Friend Class ConfigServices : Implements IModuleConfigServices
  ''' <summary>
  ''' Records, in order, each built-in help page the dialog asks for, so the dialog test can check
  ''' the Help button's page id.
  ''' </summary>
  Public HelpPages As New List(Of String)

  Public ReadOnly Property EngineProductVersion() As Version Implements IModuleCommonServices.EngineProductVersion
    Get
      Return Nothing
    End Get
  End Property
  Public ReadOnly Property EngineAssemblyVersion() As Version Implements IModuleCommonServices.EngineAssemblyVersion
    Get
      Return Nothing
    End Get
  End Property
  Public ReadOnly Property EngineFileVersion() As Version Implements IModuleCommonServices.EngineFileVersion
    Get
      Return Nothing
    End Get
  End Property
  Public ReadOnly Property ModuleItfProductVersion() As Version Implements IModuleCommonServices.ModuleItfProductVersion
    Get
      Return Nothing
    End Get
  End Property
  Public ReadOnly Property ModuleItfAssemblyVersion() As Version Implements IModuleCommonServices.ModuleItfAssemblyVersion
    Get
      Return Nothing
    End Get
  End Property
  Public ReadOnly Property ModuleItfFileVersion() As Version Implements IModuleCommonServices.ModuleItfFileVersion
    Get
      Return Nothing
    End Get
  End Property
  Public ReadOnly Property RegistryLocation() As String Implements IModuleCommonServices.RegistryLocation
    Get
      Return ""
    End Get
  End Property
  Public Sub SetRegistryValue(ByVal name As String, ByVal data As String) Implements IModuleCommonServices.SetRegistryValue
  End Sub
  Public Function GetRegistryValue(ByVal name As String, ByVal defaultData As String) As String Implements IModuleCommonServices.GetRegistryValue
    Return defaultData
  End Function
  Public ReadOnly Property AppDisplayName() As String Implements IModuleConfigServices.AppDisplayName
    Get
      Return "Tests"
    End Get
  End Property
  ''' <summary>
  ''' Messages and file displays are no-ops, so a dialog that tries to show one goes on without
  ''' waiting.
  ''' </summary>
  Public Sub ShowMessage(ByVal message As String) Implements IModuleConfigServices.ShowMessage
  End Sub
  Public Sub ShowMessage(ByVal message As String, ByVal caption As String) Implements IModuleConfigServices.ShowMessage
  End Sub
  Public Sub ShowErrorMessage(ByVal errorMessage As String) Implements IModuleConfigServices.ShowErrorMessage
  End Sub
  Public Sub ShowErrorMessage(ByVal errorMessage As String, ByVal caption As String) Implements IModuleConfigServices.ShowErrorMessage
  End Sub
  Public Sub DisplayFile(ByVal filename As String, ByVal quoted As Boolean) Implements IModuleConfigServices.DisplayFile
  End Sub
  Public Sub ShowBuiltInHelpPage(ByVal pageId As String) Implements IModuleConfigServices.ShowBuiltInHelpPage
    HelpPages.Add(pageId)
  End Sub
End Class

''' <summary>
''' Accepts and discards the loader's activity log output.
''' </summary>
Friend Class ActivityLog : Implements IActivityLogWriter
  Public Sub OnStartActivity(ByVal activityName As String) Implements IActivityLogWriter.OnStartActivity
  End Sub
  Public Sub OnEndActivity() Implements IActivityLogWriter.OnEndActivity
  End Sub
  Public Sub LogMessage(ByVal message As String) Implements IActivityLogWriter.LogMessage
  End Sub
  Public Sub LogErrorMessage(ByVal message As String) Implements IActivityLogWriter.LogErrorMessage
  End Sub
End Class
