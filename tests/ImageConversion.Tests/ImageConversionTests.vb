Imports System.Drawing.Imaging
Imports Callerel.DataBatcherModuleItf
Imports Xunit

''' <summary>
''' Exercises the image-conversion module end to end through the TestHost helpers. Each test builds
''' a step configuration string with Config, writes small real image files with MakeImage, and then
''' runs or shows the step. It compares the returned FileSet, flattened by Pathnames, and the
''' recorded log with what it expects. Every run gets a fresh temp work folder, and relative
''' destinations and source patterns resolve against it. The dialog test drives the real form and
''' checks that the XML it returns matches what Config would write for the new choices.
''' </summary>
Public Class ImageConversionTests

  ''' <summary>
  ''' A step configuration; no destination means beside each source, no items means the incoming
  ''' FileSet.
  ''' </summary>
  Private Shared Function Config(ByVal target As String, ByVal destination As String, ByVal ParamArray items() As FileSetItem) As String
    ' The items are serialized through a FileSet so that the Source element carries the same XML
    ' the module reads back.
    Dim fileSet As New FileSet
    For Each item As FileSetItem In items
      fileSet.Add(item)
    Next
    ' Booleans format as True or False. Nothing as the destination gives
    ' OutputToSourceFolder="True" and DestinationFolderPath="", while an empty string gives
    ' "False" and "". IncomingFileSet is True only when no items are passed. JpegExtension is
    ' fixed at Jpeg, so tests that need Jpg replace the quoted value in the returned string.
    Return String.Format("<ImageConversion Version=""1.0"" TargetFormat=""{0}"" JpegExtension=""Jpeg"" OutputToSourceFolder=""{1}"" DestinationFolderPath=""{2}""><Source IncomingFileSet=""{3}"">{4}</Source></ImageConversion>", _
        target, destination Is Nothing, destination, items.Length = 0, fileSet.SaveToXmlDoc().OuterXml)
  End Function

  Private Shared Function MakeImage(ByVal pathname As String, ByVal format As ImageFormat) As FileSetItem
    Directory.CreateDirectory(Path.GetDirectoryName(pathname))
    Using bitmap As New Bitmap(6, 4)
      ' Every source is 6 by 4, a size each converted file must keep; the red pixel keeps the
      ' image from being uniform.
      bitmap.SetPixel(1, 1, Color.Red)
      bitmap.Save(pathname, format)
    End Using
    ' With True, False a wildcard item matches only the folder it names, as
    ' ConvertsWildcardsBesideTheirSources shows; the items made here name single files.
    Return New FileSetItem(pathname, True, False)
  End Function

  ''' <summary>
  ''' Keeps enumeration order, so the array assertions also check the order of results.
  ''' </summary>
  Private Shared Function Pathnames(ByVal fileSet As FileSet) As String()
    Dim result As New List(Of String)
    For Each item As FileSetItem In fileSet
      result.Add(item.Pathname)
    Next
    Return result.ToArray()
  End Function

  <Fact>
  Public Sub ConvertsToEachTargetFormat()
    Dim work As String = NewTempFolder()
    Dim incoming As New FileSet
    incoming.Add(MakeImage(Path.Combine(work, "src", "red.png"), ImageFormat.Png))
    incoming.Add(MakeImage(Path.Combine(work, "src", "green.bmp"), ImageFormat.Bmp))
    ' A GIF decodes to an indexed (palette) bitmap.
    incoming.Add(MakeImage(Path.Combine(work, "src", "blue.gif"), ImageFormat.Gif))
    ' The text file is in every run, so each target's log must contain the not-a-supported-image
    ' message.
    File.WriteAllText(Path.Combine(work, "src", "notes.txt"), "not an image")
    incoming.Add(New FileSetItem(Path.Combine(work, "src", "notes.txt")))

    ' Each row holds a target name, the expected ImageFormat and the expected outputs in incoming
    ' order. The source already in the target format is left out: BMP omits green.bmp, so only
    ' JPEG and TIFF expect all three.
    Dim cases(,) As Object = { _
        {"BMP", ImageFormat.Bmp, New String() {"red.bmp", "blue.bmp"}}, _
        {"GIF", ImageFormat.Gif, New String() {"red.gif", "green.gif"}}, _
        {"JPEG", ImageFormat.Jpeg, New String() {"red.jpeg", "green.jpeg", "blue.jpeg"}}, _
        {"PNG", ImageFormat.Png, New String() {"green.png", "blue.png"}}, _
        {"TIFF", ImageFormat.Tiff, New String() {"red.tiff", "green.tiff", "blue.tiff"}}}
    For i As Integer = 0 To cases.GetUpperBound(0)
      Dim services As New RuntimeServices(work)
      Dim destination As String = Path.Combine(work, "out", cases(i, 0))
      ' The relative destination out\BMP resolves against the work folder, giving work\out\BMP,
      ' the folder the checks below open.
      Dim result As FileSet = RunStep(Config(cases(i, 0), Path.Combine("out", cases(i, 0))), incoming, services)
      Dim expected As New List(Of String)
      For Each name As String In cases(i, 2)
        expected.Add(Path.Combine(destination, name))
        Using converted As Image = Image.FromFile(Path.Combine(destination, name))
          ' The decoded container format is compared by GUID, and the size must survive conversion
          ' unchanged.
          Assert.Equal(CType(cases(i, 1), ImageFormat).Guid, converted.RawFormat.Guid)
          Assert.Equal(New Size(6, 4), converted.Size)
        End Using
      Next
      Assert.Equal(expected.ToArray(), Pathnames(result))
      Assert.Contains("Ignored; the file isn't a supported image file.", services.Log)
      ' Two outputs mean that one source was skipped for already matching the target format.
      If expected.Count = 2 Then
        Assert.Contains("Ignored; the file is already in the target format.", services.Log)
      End If
      Assert.Contains(String.Format("Creating destination folder '{0}'", destination), services.Log)
    Next

    ' An empty destination is not Nothing, so OutputToSourceFolder is False and the outputs land
    ' directly in the work folder. Swapping Jpeg for Jpg makes them end in .jpg.
    Dim jpg As FileSet = RunStep(Config("JPEG", "").Replace("""Jpeg""", """Jpg"""), incoming, New RuntimeServices(work))
    Assert.Equal(New String() {Path.Combine(work, "red.jpg"), Path.Combine(work, "green.jpg"), Path.Combine(work, "blue.jpg")}, Pathnames(jpg))

    ' A same-named source in another folder doesn't replace a file the step wrote.
    Dim twice As New RuntimeServices(work)
    Dim other As FileSetItem = MakeImage(Path.Combine(work, "other", "red.png"), ImageFormat.Png)
    ' Both sources map to once\red.jpeg. The first one wins; the second is logged as an error and
    ' left out of the result. IncomingFileSet is False here, so the empty incoming set plays no
    ' part.
    jpg = RunStep(Config("JPEG", "once", incoming(0).Clone(), other), New FileSet, twice)
    Assert.Equal(New String() {Path.Combine(work, "once", "red.jpeg")}, Pathnames(jpg))
    Assert.Contains(String.Format("ERROR Failed to convert file '{0}'.  The step has already written '{1}' from another file.", _
        other.Pathname, Path.Combine(work, "once", "red.jpeg")), twice.Log)
  End Sub

  <Fact>
  Public Sub ConvertsWildcardsBesideTheirSources()
    Dim work As String = NewTempFolder()
    MakeImage(Path.Combine(work, "a.png"), ImageFormat.Png)
    MakeImage(Path.Combine(work, "sub", "b.png"), ImageFormat.Png)
    MakeImage(Path.Combine(work, "sub", "c.bmp"), ImageFormat.Bmp)

    ' A full-path *.png with subfolder matching off finds only a.png, and OutputToSourceFolder
    ' True puts the GIF beside it.
    Dim result As FileSet = RunStep(Config("GIF", Nothing, New FileSetItem(Path.Combine(work, "*.png"), True, False)), New FileSet, New RuntimeServices(work))
    Assert.Equal(New String() {Path.Combine(work, "a.gif")}, Pathnames(result))

    ' A relative pattern resolves against the work folder. With the third argument True it also
    ' finds sub\b.png, while sub\c.bmp doesn't match the pattern and gets no GIF.
    result = RunStep(Config("GIF", Nothing, New FileSetItem("*.png", True, True)), New FileSet, New RuntimeServices(work))
    Assert.Equal(New String() {Path.Combine(work, "a.gif"), Path.Combine(work, "sub", "b.gif")}, Pathnames(result))
    Assert.True(File.Exists(Path.Combine(work, "sub", "b.gif")))
    Assert.False(File.Exists(Path.Combine(work, "sub", "c.gif")))

    Dim services As New RuntimeServices(work)
    ' A plain path naming no existing file yields an empty result and a hint to use a wildcard,
    ' not an error.
    result = RunStep(Config("GIF", Nothing, New FileSetItem(Path.Combine(work, "missing.png"))), New FileSet, services)
    Assert.Equal(0, result.Count)
    Assert.Contains("Ignored; to specify multiple files in a folder, use a wildcard specification.", services.Log)
  End Sub

  <Fact>
  Public Sub InvalidConfigurationTerminatesOnlyWhenErrorsAreFatal()
    Dim services As New RuntimeServices(NewTempFolder())
    ' An invalid configuration makes ExecuteStep return Nothing; with TreatErrorsAsFatal False the
    ' job goes on.
    Assert.Null(RunStep("<Other/>", New FileSet, services))
    Assert.Contains("ERROR The configuration XML is invalid.  The name of the root element is invalid (should be ""ImageConversion"").", services.Log)
    Assert.False(services.Terminated)

    ' The same services object is reused, so its log holds both runs' messages and Terminated
    ' reflects only the second run.
    services.ErrorsAreFatal = True
    Assert.Null(RunStep("<ImageConversion/>", New FileSet, services))
    Assert.Contains("ERROR The configuration XML is invalid.  The 'Source' XML element is missing.", services.Log)
    Assert.True(services.Terminated)
  End Sub

  <Fact>
  Public Sub FindsTextInTheConfiguration()
    Dim moduleConfig As IModuleConfig = NewLoader().NewConfigInstance()
    Dim services As New ConfigServices
    ' Matching ignores case and covers the destination folder and source pathnames but not the
    ' target format; an empty search text finds nothing.
    Assert.True(moduleConfig.FindInStepConfiguration("OUT", Config("GIF", "outfolder"), services))
    Assert.True(moduleConfig.FindInStepConfiguration("Photo", Config("GIF", Nothing, New FileSetItem("photo.png")), services))
    Assert.False(moduleConfig.FindInStepConfiguration("GIF", Config("GIF", Nothing), services))
    Assert.False(moduleConfig.FindInStepConfiguration("", Config("GIF", "out"), services))
  End Sub

  <Fact>
  Public Sub DialogReturnsWhatItShows()
    Dim services As New ConfigServices
    Dim shown As String = Nothing
    ' The callback reads the controls as loaded from the configuration, then changes them and
    ' presses Help and OK. OK closes the dialog, so ShowStepConfiguration returns.
    Dim result As String = ShowStepConfiguration( _
        Config("TIFF", "out", New FileSetItem("x.png")).Replace("""Jpeg""", """Jpg"""), services, _
        Sub(dialog As Form)
          shown = String.Join(",", New String() { _
              Find(Of ComboBox)(dialog, "convertToCombo").SelectedIndex.ToString(), _
              Find(Of ComboBox)(dialog, "jpegExtensionCombo").SelectedIndex.ToString(), _
              Find(Of TextBox)(dialog, "destinationPathTB").Text, _
              Find(Of RadioButton)(dialog, "sourceFilesRB").Checked.ToString(), _
              Find(Of FileSetUC)(dialog, "sourceFileSetUC").FileSet(0).Pathname})
          Find(Of ComboBox)(dialog, "convertToCombo").SelectedIndex = 1
          Find(Of ComboBox)(dialog, "jpegExtensionCombo").SelectedIndex = 1
          Find(Of CheckBox)(dialog, "writeToSourceFolderCB").Checked = True
          Find(Of Button)(dialog, "helpBtn").PerformClick()
          Find(Of Button)(dialog, "okBtn").PerformClick()
        End Sub)
    ' TIFF loads as index 4 and Jpg as index 0 in their lists; sourceFilesRB is checked because
    ' the configuration lists its own source files.
    Assert.Equal("4,0,out,True,x.png", shown)
    Assert.Equal(New String() {"ImageConversionModule_ConfigDlg"}, services.HelpPages.ToArray())
    ' Checking the write-to-source box sets OutputToSourceFolder True but keeps the typed
    ' destination out in DestinationFolderPath. Combo index 1 selects GIF and the Jpeg extension.
    Assert.Equal(Config("GIF", Nothing, New FileSetItem("x.png")).Replace("DestinationFolderPath=""""", "DestinationFolderPath=""out"""), result)
  End Sub

End Class
