' Runs one image-conversion step. ExecuteStep parses the step's XML settings, picks either the
' incoming FileSet or the configured one, resolves the destination folder, and hands the items to
' ConvertFileSet. Plain files go to ConvertFile. Wildcard items go to ProcessWildcard, which walks
' the matching files, and every subfolder when asked, calling ConvertFile for each image not
' already in the target format. ConvertFile loads each image with System.Drawing, saves it under
' the same base name with the target extension, and adds the new pathname to the outgoing FileSet.
' m_destinationFolderExists is reset on each run, so the destination folder is checked or created
' on the first file that needs it. Errors are logged per item; when errors are fatal the job is
' terminated, and the loops check IsCancelledOrTerminated before each further item.
Imports System
Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.Globalization
Imports System.IO
Imports System.Xml

Imports Callerel.DataBatcherModuleItf

Friend Class ModuleRuntime : Inherits ModuleIdentity : Implements IModuleRuntime

#Region "IModuleRuntime members"
  ''' <summary>
  ''' Returns Nothing when the settings XML can't be parsed or the job is already cancelled.
  ''' Otherwise it returns the outgoing FileSet, which is empty when the source has no items or the
  ''' destination path can't be resolved.
  ''' </summary>
  Public Function ExecuteStep( _
                   ByVal configXml As String, _
                   ByVal incomingFileSet As FileSet, _
                   ByVal services As IModuleRuntimeServices _
                   ) As FileSet Implements Callerel.DataBatcherModuleItf.IModuleRuntime.ExecuteStep

    ' Convert the configuration XML into a configuration settings object:

    Dim configSettings As StepConfigSettings = New StepConfigSettings
    Try
      ' An empty string skips Load and keeps the constructor's defaults: incoming FileSet as
      ' source, BMP as target, output next to each source file.
      If configXml.Length > 0 Then
        configSettings.Load(configXml)
      End If
    Catch ex As Exception
      services.LogErrorMessage("The configuration XML is invalid.  " & ex.Message)
      If services.TreatErrorsAsFatal Then
        services.TerminateJob()
      End If
      Return Nothing
    End Try

    ' Determine the source FileSet:

    Dim sourceFS As FileSet
    ' The in-step FileSet is used only when the settings turn the incoming source off.
    If configSettings.SourceIncomingFileSet Then
      sourceFS = incomingFileSet
    Else
      sourceFS = configSettings.SourceFileSet
    End If

    ' Start building the outgoing FileSet:

    Dim outgoingFS As New FileSet

    ' This check comes before StartLogActivity, so a cancelled job returns without opening a log
    ' activity that would then need closing.
    If services.IsCancelled Then
      Return Nothing
    End If

    services.Progress("Converting image files")
    ' Every return below this point calls EndLogActivity, pairing with this call.
    services.StartLogActivity("Converting image files")

    If configSettings.SourceIncomingFileSet Then
      services.LogMessage(String.Format(CultureInfo.InvariantCulture, _
          "Source = incoming FileSet, containing {0} items.", sourceFS.Count))
    Else
      services.LogMessage(String.Format(CultureInfo.InvariantCulture, _
          "Source = in-step FileSet, containing {0} items.", sourceFS.Count))
    End If

    services.LogMessage(String.Format(CultureInfo.InvariantCulture, _
        "Target image format = {0}.", configSettings.TargetFormat))
    ' When OutputToSourceFolder is True, any DestinationFolderPath in the settings is ignored.
    If configSettings.OutputToSourceFolder Then
      services.LogMessage("Destination folder = the folder in which each source file lives.")
    Else
      Dim destFolder As String = configSettings.DestinationFolderPath
      ' The '<empty>' text is only for the log message; the fallback to the work folder happens
      ' further down.
      If destFolder.Length = 0 Then
        destFolder = "<empty>"
      End If
      services.LogMessage(String.Format(CultureInfo.InvariantCulture, _
          "Destination folder = '{0}'.", destFolder))
    End If

    ' An empty source yields an empty FileSet rather than Nothing.
    If sourceFS.Count = 0 Then
      services.LogMessage("There are no items in source FileSet to be processed.")
      services.EndLogActivity()
      Return outgoingFS
    End If

    ' Determine the destination folder (or leave it empty to indicate that
    ' output files should be stored in the source files' folders):

    Dim destinationFolder As String = ""
    ' destinationFolder stays empty when output goes beside each source file; ConvertFile then
    ' uses each file's own DirectoryName. A blank configured path falls back to the services' work
    ' folder.
    If Not configSettings.OutputToSourceFolder Then
      destinationFolder = configSettings.DestinationFolderPath
      If destinationFolder.Length = 0 Then
        destinationFolder = services.WorkFolderPathname
        services.LogMessage(String.Format(CultureInfo.InvariantCulture, _
            "Resolved the destination folder to '{0}'.", destinationFolder))
      Else
        Try
          ' A non-blank path is resolved through Helper with the services. A failure here
          ' terminates the job whatever TreatErrorsAsFatal says.
          destinationFolder = Helper.ResolveSpecialOrRelativePathname( _
              destinationFolder, services)
        Catch ex As Exception
          services.LogFatalErrorMessage("The destination folder's pathname is invalid.  " & ex.Message)
          services.TerminateJob()
          services.EndLogActivity()
          Return outgoingFS
        End Try
        ' This is logged only when resolution changed the text of the configured path.
        If destinationFolder <> configSettings.DestinationFolderPath Then
          services.LogMessage(String.Format(CultureInfo.InvariantCulture, _
              "Resolved the destination folder to '{0}'.", destinationFolder))
        End If
      End If
    End If

    ' Convert image files in the source FileSet:

    Try
      ' The Finally closes the step's log activity even if ConvertFileSet throws.
      ConvertFileSet(sourceFS, outgoingFS, configSettings, destinationFolder, services)
    Finally
      services.EndLogActivity()
    End Try

    Return outgoingFS
  End Function

  Public Sub Dispose() Implements Callerel.DataBatcherModuleItf.IModuleRuntime.Dispose
    ' This module stores no unmanaged resources.
  End Sub
#End Region

#Region "Private methods"
  ''' <summary>
  ''' Walks the source items in order, each inside its own log activity, and reports progress as a
  ''' percentage after each one.
  ''' </summary>
  Private Sub ConvertFileSet( _
                  ByVal sourceFS As FileSet, _
                  ByVal outgoingFS As FileSet, _
                  ByVal configSettings As StepConfigSettings, _
                  ByVal destinationFolder As String, _
                  ByVal services As IModuleRuntimeServices _
                  )
    ' The flag is reset on each run, so a folder confirmed during an earlier ExecuteStep call on
    ' this instance is checked again.
    m_destinationFolderExists = False

    For itemIndex As Integer = 0 To sourceFS.Count - 1
      ' This check runs before each item, so cancellation or termination stops the walk between
      ' items.
      If services.IsCancelledOrTerminated Then
        Return
      End If

      Dim fsi As FileSetItem = sourceFS(itemIndex)

      services.StartLogActivity(String.Format(CultureInfo.InvariantCulture, _
          "Item #{0}", itemIndex + 1))
      Dim itemPathname As String = fsi.Pathname
      ' The '<empty>' text only affects the log line; fsi.Pathname itself is passed on unchanged
      ' to CheckStatus.
      If itemPathname.Length = 0 Then
        itemPathname = "<empty>"
      End If
      services.LogMessage(String.Format(CultureInfo.InvariantCulture, _
          "Pathname = '{0}'", itemPathname))
      Try
        ' CheckStatus resolves the pathname against the work folder and classifies it; the
        ' resolved form, not fsi.Pathname, is what gets converted or expanded.
        Dim itemStatusInfo As FileSetItemStatusInfo = fsi.CheckStatus(services.WorkFolderPathname)
        Dim resolvedPathname As String = itemStatusInfo.ResolvedPathname
        If resolvedPathname <> fsi.Pathname Then
          services.LogMessage(String.Format(CultureInfo.InvariantCulture, _
              "Resolved the item's pathname to '{0}'.", resolvedPathname))
        End If
        services.LogMessage("Status = " & itemStatusInfo.StatusText)

        Select Case itemStatusInfo.Status
          Case FileSetItemStatus.File
            ' ConvertFile catches errors from loading and saving the image itself. This handler
            ' therefore sees failures before that point, such as building the FileInfo or the
            ' output pathname.
            Try
              Dim fi As FileInfo = New FileInfo(resolvedPathname)
              ConvertFile(fi, outgoingFS, configSettings, destinationFolder, services)
            Catch ex As Exception
              services.LogErrorMessage("Failed to process the file.  " & ex.Message)
              If services.TreatErrorsAsFatal Then
                services.TerminateJob()
                Return
              End If
            End Try

          Case FileSetItemStatus.DoesntExist
            services.LogMessage("Ignored; to specify multiple files in a folder, use a wildcard specification.")

          Case FileSetItemStatus.WildcardSpec
            ' Each wildcard item carries its own IncludeSubfolders flag, which decides whether
            ' ProcessWildcard recurses.
            ProcessWildcard(resolvedPathname, fsi.IncludeSubfolders, outgoingFS, configSettings, destinationFolder, services)

          Case Else
            services.LogMessage("Can't convert the item; its status indicates why not.")

        End Select
      Finally
        ' EndLogActivity runs even when a fatal error returns early out of the loop.
        services.EndLogActivity()
      End Try

      ' Update the progress indicator:

      services.Progress(CInt(CSng(itemIndex + 1) / CSng(sourceFS.Count) * 100))
    Next
  End Sub

  ''' <summary>
  ''' Converts one file, skipping it when its extension isn't a supported format or already matches
  ''' the target. The output keeps the source base name and takes the target extension.
  ''' </summary>
  Private Sub ConvertFile( _
                  ByVal imageFile As FileInfo, _
                  ByVal outgoingFS As FileSet, _
                  ByVal configSettings As StepConfigSettings, _
                  ByVal destinationFolder As String, _
                  ByVal services As IModuleRuntimeServices _
                  )
    ' A local copy is used so that writing beside the source replaces the folder per file without
    ' touching the shared destinationFolder argument.
    Dim destFolder As String = destinationFolder

    If services.IsCancelledOrTerminated Then
      Return
    End If

    Dim srcImgFormat As ModuleImageFormat

    ' Ignore the item if it's not an image file in a supported format:

    If Not IsImageFile(imageFile, srcImgFormat) Then
      services.LogMessage("Ignored; the file isn't a supported image file.")
      Return
    End If

    ' Ignore the item if it's already in the target format:

    If srcImgFormat = configSettings.TargetFormat Then
      services.LogMessage("Ignored; the file is already in the target format.")
      Return
    End If

    ' Ensure the destination folder exists (or determine the source folder):

    If configSettings.OutputToSourceFolder Then
      destFolder = imageFile.DirectoryName
    Else
      ' After the first success, the field short-circuits this check. A failure returns without
      ' converting, and the next file tries to create the folder again.
      If Not m_destinationFolderExists Then
        If Not EnsureDestinationFolderExists(destinationFolder, services) Then
          Return
        End If
      End If
    End If

    ' Determine the name for the processed image file:

    Dim destPathname As String = Path.Combine(destFolder, imageFile.Name)
    ' For example, photo.PNG with target JPEG and JpegExtension Jpg, in destination folder D:\out,
    ' becomes D:\out\photo.jpg.
    destPathname = Path.ChangeExtension(destPathname, _
        GetExtension(configSettings.TargetFormat, configSettings.JpegExtension))

    ' Convert the image:

    Dim bm As Bitmap = Nothing
    ' bm starts as Nothing so the Finally disposes only a bitmap that was actually created.
    Try
      ' A file this step already wrote, from a same-named source in another folder, is kept.
      If outgoingFS.Contains(destPathname) Then
        ' Throwing here sends the name clash through the same logging and fatal-error handling as
        ' a failed conversion. For example, a\img.png and b\img.png both map to out\img.jpg, so
        ' the second one is reported and skipped.
        Throw New ImageConversionException(String.Format(CultureInfo.InvariantCulture, _
            "The step has already written '{0}' from another file.", destPathname))
      End If
      ' The format was chosen by extension only, so a file whose content can't be decoded fails
      ' here and is logged by the Catch.
      bm = New Bitmap(imageFile.FullName)
      ' Mono's GDI+ can't write an indexed (palette) bitmap as TIFF and writes a broken palette
      ' for it as BMP, so such a bitmap is saved from a non-indexed copy.
      If (bm.PixelFormat And PixelFormat.Indexed) <> 0 Then
        ' bm is reassigned to the copy, so the indexed original must be disposed here; the Finally
        ' only disposes the copy.
        Dim indexed As Bitmap = bm
        bm = New Bitmap(indexed)
        indexed.Dispose()
      End If
      ' The encoder comes from GetImageFormat and the extension from GetExtension. Both switch on
      ' the same TargetFormat, so the file's name and content agree.
      bm.Save(destPathname, GetImageFormat(configSettings.TargetFormat))

      services.LogMessage(String.Format( _
          CultureInfo.InvariantCulture, _
          "Converted '{0}' to {1} as '{2}'.", _
          imageFile.FullName, _
          configSettings.TargetFormat.ToString, _
          destPathname))

      ' Add the converted file to the outgoing FileSet:

      outgoingFS.Add(New FileSetItem(destPathname))
      services.LogMessage("Output file added to the step's outgoing FileSet.")
    Catch ex As Exception
      ' The failed file is skipped. Unless errors are fatal, the caller's loop goes on to later
      ' files.
      services.LogErrorMessage(String.Format( _
          CultureInfo.InvariantCulture, _
          "Failed to convert file '{0}'.  {1}", _
          imageFile.FullName, _
          ex.Message))
      If services.TreatErrorsAsFatal Then
        services.TerminateJob()
        Return
      Else
        Return
      End If
    Finally
      ' The Finally runs on every path, including the returns inside the Catch.
      If Not (bm Is Nothing) Then
        bm.Dispose()
      End If
    End Try
  End Sub

  ''' <summary>
  ''' Splits the spec into a folder and a file pattern, so "C:\pics\*.png" gives folder "C:\pics"
  ''' and pattern "*.png". It converts the matching images, then repeats the same pattern in each
  ''' subfolder when includeSubfolders is set.
  ''' </summary>
  Private Sub ProcessWildcard( _
                  ByVal wildcard As String, _
                  ByVal includeSubfolders As Boolean, _
                  ByVal outgoingFS As FileSet, _
                  ByVal configSettings As StepConfigSettings, _
                  ByVal destinationFolder As String, _
                  ByVal services As IModuleRuntimeServices _
                  )
    Try
      Dim folder As String = Path.GetDirectoryName(wildcard)
      Dim fileSpec As String = Path.GetFileName(wildcard)
      Dim di As DirectoryInfo = New DirectoryInfo(folder)

      ' Process all the image files in the folder:

      Dim fileList() As FileInfo = di.GetFiles(fileSpec)
      For Each fi As FileInfo In fileList
        If services.IsCancelledOrTerminated Then
          Return
        End If

        Dim fileFormat As ModuleImageFormat
        ' These checks repeat ConvertFile's own; filtering here keeps ConvertFile from logging an
        ' "Ignored" line for each non-image match.
        If IsImageFile(fi, fileFormat) Then
          If fileFormat <> configSettings.TargetFormat Then
            ConvertFile(fi, outgoingFS, configSettings, destinationFolder, services)
          End If
        End If
      Next

      ' If requested, process all the subfolders:

      If includeSubfolders Then
        Dim subfolders() As DirectoryInfo = di.GetDirectories
        For Each dirInfo As DirectoryInfo In subfolders
          If services.IsCancelledOrTerminated Then
            Return
          Else
            ' Passing True makes every lower level descend too. Each recursive call has its own
            ' Try, so a failure in one subtree is logged there and its sibling folders still run.
            ProcessWildcard( _
                Path.Combine(dirInfo.FullName, fileSpec), _
                True, _
                outgoingFS, _
                configSettings, _
                destinationFolder, _
                services)
          End If
        Next
      End If
    Catch ex As Exception
      ' An error while listing or parsing paths abandons the rest of this folder; files already
      ' converted stay in the outgoing FileSet.
      services.LogErrorMessage("Failed to process all the files indicated by the wildcard " & _
          "specification.  " & ex.Message)
      If services.TreatErrorsAsFatal Then
        services.TerminateJob()
        Return
      Else
        Return
      End If
    End Try
  End Sub

  ''' <summary>
  ''' Classifies by extension only, ignoring case: .jpg and .jpeg both map to JPEG, and .tif and
  ''' .tiff both map to TIFF. fileFormat is not assigned on False, so callers read it only after
  ''' True.
  ''' </summary>
  Private Function IsImageFile(ByVal fi As FileInfo, ByRef fileFormat As ModuleImageFormat) As Boolean
    Select Case fi.Extension.ToLowerInvariant
      Case ".bmp"
        fileFormat = ModuleImageFormat.BMP
        Return True
      Case ".gif"
        fileFormat = ModuleImageFormat.GIF
        Return True
      Case ".jpeg"
        fileFormat = ModuleImageFormat.JPEG
        Return True
      Case ".jpg"
        fileFormat = ModuleImageFormat.JPEG
        Return True
      Case ".png"
        fileFormat = ModuleImageFormat.PNG
        Return True
      Case ".tiff"
        fileFormat = ModuleImageFormat.TIFF
        Return True
      Case ".tif"
        fileFormat = ModuleImageFormat.TIFF
        Return True
      Case Else
        Return False
    End Select
  End Function

  ''' <summary>
  ''' Returns True once the folder exists, creating it if needed, and caches that success in
  ''' m_destinationFolderExists.
  ''' </summary>
  Private Function EnsureDestinationFolderExists( _
                       ByVal destFolder As String, _
                       ByVal services As IModuleRuntimeServices) As Boolean
    If m_destinationFolderExists Then
      Return True  ' Already checked
    End If

    If Directory.Exists(destFolder) Then
      m_destinationFolderExists = True
      Return True
    End If

    services.LogMessage(String.Format( _
        CultureInfo.InvariantCulture, _
        "Creating destination folder '{0}'", _
        destFolder))
    Try
      ' CreateFolderForFile takes a file pathname, so a file name is appended to make destFolder
      ' the folder it creates.
      Helper.CreateFolderForFile(Path.Combine(destFolder, "dummy.txt"))
      m_destinationFolderExists = True
      Return True
    Catch ex As Exception
      services.LogErrorMessage("Failed to create the destination folder.  " & ex.Message)
      services.LogMessage("Can't continue converting files because the destination folder couldn't be created.")
      If services.TreatErrorsAsFatal Then
        services.TerminateJob()
        Return False
      Else
        Return False
      End If
    End Try
  End Function

  ''' <summary>
  ''' Unknown enum values fall back to BMP, as GetExtension does, so the encoding and the extension
  ''' still match.
  ''' </summary>
  Private Function GetImageFormat(ByVal imgFormat As ModuleImageFormat) As ImageFormat
    Select Case imgFormat
      Case ModuleImageFormat.BMP
        Return ImageFormat.Bmp
      Case ModuleImageFormat.GIF
        Return ImageFormat.Gif
      Case ModuleImageFormat.JPEG
        Return ImageFormat.Jpeg
      Case ModuleImageFormat.PNG
        Return ImageFormat.Png
      Case ModuleImageFormat.TIFF
        Return ImageFormat.Tiff
      Case Else
        Return ImageFormat.Bmp
    End Select
  End Function

  ''' <summary>
  ''' For JPEG, a JpegExtension value other than the two members yields .jpeg, while
  ''' StepConfigSettings defaults to Jpg. TIFF output is always named .tiff, never .tif.
  ''' </summary>
  Private Function GetExtension( _
                       ByVal imgFormat As ModuleImageFormat, _
                       ByVal jpegExt As JpegExtension _
                       ) As String
    Select Case imgFormat
      Case ModuleImageFormat.BMP
        Return ".bmp"
      Case ModuleImageFormat.GIF
        Return ".gif"
      Case ModuleImageFormat.JPEG
        If jpegExt = JpegExtension.Jpeg Then
          Return ".jpeg"
        ElseIf jpegExt = JpegExtension.Jpg Then
          Return ".jpg"
        Else
          Return ".jpeg"
        End If
      Case ModuleImageFormat.PNG
        Return ".png"
      Case ModuleImageFormat.TIFF
        Return ".tiff"
      Case Else
        Return ".bmp"
    End Select
  End Function

  ''' <summary>
  ''' Per-run cache: it is False at the start of ConvertFileSet and becomes True once the
  ''' destination folder is found or created.
  ''' </summary>
  Private m_destinationFolderExists As Boolean
#End Region

End Class
