Imports System
Imports System.Xml

Imports Callerel.DataBatcherModuleItf

''' <summary>
''' A step's settings. They round-trip through Save and Load as XML with the root element
''' "ImageConversion".
''' </summary>
Friend Class StepConfigSettings

#Region "Public methods"
  Public Sub New()
    DefaultState()
  End Sub

  Public Sub Load(ByVal xml As String)
    ' This method initializes the object using the supplied XML.  If the XML is not what's
    ' expected, an exception with the message intended for the user is thrown.
    '
    ' The load code is designed to be forgiving of any mistakes in the XML.  This is done as
    ' a convenience to the step editor user, so that he or she doesn't have to start all over
    ' again if the step editor is updated from a previous to a current version, and some
    ' settings become obsolete or are renamed.  If at all possible, the load code should just
    ' pick a reasonable default value rather than fail.

    If xml Is Nothing Then
      ' Nothing is rejected. An empty string yields the default state instead.
      Throw New ArgumentNullException("xml")
    End If

    ' Start with a default state:

    DefaultState()
    If xml.Length = 0 Then
      ' Use default state for an empty string
      Return
    End If

    ' Read settings from the XML:

    Dim xmlDoc As XmlDocument = New XmlDocument
    ' A malformed document throws XmlException, which is not wrapped. ExecuteStep reports it as
    ' invalid configuration.
    xmlDoc.LoadXml(xml)
    If xmlDoc.DocumentElement.Name <> "ImageConversion" Then
      Throw New ImageConversionException( _
          "The name of the root element is invalid (should be ""ImageConversion"").")
    End If

    ' <Source> element:

    Dim node As XmlNode
    Dim nodeAsElement As XmlElement
    Dim root As XmlElement = xmlDoc.DocumentElement
    node = root.SelectSingleNode("Source")
    nodeAsElement = CType(node, XmlElement)
    ' Only the Source element is mandatory; every other setting has a fallback.
    If nodeAsElement Is Nothing Then
      Throw New ImageConversionException( _
          "The 'Source' XML element is missing.")
    End If
    m_sourceIncomingFileSet = Helper.StringToBool(nodeAsElement.GetAttribute("IncomingFileSet"))
    node = nodeAsElement.SelectSingleNode("DataBatcherFileSet")
    nodeAsElement = CType(node, XmlElement)
    If nodeAsElement Is Nothing Then
      ' With no FileSet element, the in-step FileSet is empty.
      m_sourceFileSet.Reset()
    Else
      Try
        m_sourceFileSet.Load(nodeAsElement.OuterXml)
      Catch ex As Exception
        Throw New ImageConversionException( _
            "Failed to load the source FileSet.  " & ex.Message)
      End Try
    End If

    ' Other settings:

    Try
      ' Parsing ignores case. A missing attribute reads as "" and falls back to BMP. A numeric
      ' string such as "9" parses even though no member has that value; GetImageFormat and
      ' GetExtension then treat it as BMP.
      Dim value As Object = [Enum].Parse( _
          GetType(ModuleImageFormat), _
          root.GetAttribute("TargetFormat"), _
          True)
      m_targetFormat = CType(value, ModuleImageFormat)
    Catch ex As Exception
      m_targetFormat = ModuleImageFormat.BMP
    End Try

    Try
      Dim value As Object = [Enum].Parse( _
          GetType(JpegExtension), _
          root.GetAttribute("JpegExtension"), _
          True)
      m_jpegExtension = CType(value, JpegExtension)
    Catch ex As Exception
      ' Matches the DefaultState value.
      m_jpegExtension = JpegExtension.Jpg
    End Try

    m_outputToSourceFolder = Helper.StringToBool(root.GetAttribute("OutputToSourceFolder"), True)
    ' A missing attribute gives "", which ExecuteStep resolves to the work folder.
    m_destinationFolderPath = root.GetAttribute("DestinationFolderPath")
  End Sub

  ''' <summary>
  ''' Writes every attribute Load reads. Load does not read the Version attribute.
  ''' </summary>
  Public Function Save() As String
    ' This method returns a string containing the object's state in XML format.

    Dim xmlDoc As XmlDocument = New XmlDocument

    ' Add the root element:

    Dim root As XmlElement = xmlDoc.CreateElement("ImageConversion")
    xmlDoc.AppendChild(root)

    Dim attr As XmlAttribute = xmlDoc.CreateAttribute("Version")
    attr.Value = "1.0"
    root.Attributes.Append(attr)

    ' Add the Source element:

    Dim sourceElement As XmlElement = xmlDoc.CreateElement("Source")
    root.AppendChild(sourceElement)
    sourceElement.InnerXml = m_sourceFileSet.SaveToXmlDoc.OuterXml

    Dim attrIncomingFileSet As XmlAttribute = xmlDoc.CreateAttribute("IncomingFileSet")
    ' Boolean.ToString writes "True" or "False".
    attrIncomingFileSet.Value = m_sourceIncomingFileSet.ToString
    sourceElement.Attributes.Append(attrIncomingFileSet)

    ' Add "TargetFormat" attribute to the root element:

    Dim attrTargetFormat As XmlAttribute = xmlDoc.CreateAttribute("TargetFormat")
    attrTargetFormat.Value = m_targetFormat.ToString
    root.Attributes.Append(attrTargetFormat)

    ' Add "JpegExtension" attribute to the root element:

    Dim attrJpegExtension As XmlAttribute = xmlDoc.CreateAttribute("JpegExtension")
    attrJpegExtension.Value = m_jpegExtension.ToString
    root.Attributes.Append(attrJpegExtension)

    ' Add "OutputToSourceFolder" attribute to the root element:

    Dim attrOutputToSourceFolder As XmlAttribute = xmlDoc.CreateAttribute("OutputToSourceFolder")
    attrOutputToSourceFolder.Value = m_outputToSourceFolder.ToString
    root.Attributes.Append(attrOutputToSourceFolder)

    ' Add "DestinationFolderPath" attribute to the root element:

    Dim attrDestinationFolderPath As XmlAttribute = xmlDoc.CreateAttribute("DestinationFolderPath")
    attrDestinationFolderPath.Value = m_destinationFolderPath
    root.Attributes.Append(attrDestinationFolderPath)

    ' Return the XML:

    Return xmlDoc.OuterXml
  End Function

  ''' <summary>
  ''' Case-insensitive ordinal match over the destination path and the in-step pathnames only. The
  ''' format settings are not searched. searchText must not be Nothing, because IndexOf would
  ''' throw.
  ''' </summary>
  Public Function Find(ByVal searchText As String) As Boolean
    ' This method returns True if the search text is found in any of the settings
    ' managed by the object.  Otherwise False is returned.

    If m_destinationFolderPath.IndexOf(searchText, StringComparison.OrdinalIgnoreCase) >= 0 Then
      Return True
    End If
    For Each fsi As FileSetItem In m_sourceFileSet
      If fsi.Pathname.IndexOf(searchText, StringComparison.OrdinalIgnoreCase) >= 0 Then
        Return True
      End If
    Next
    Return False
  End Function
#End Region

#Region "Public properties"
  Public Property SourceIncomingFileSet() As Boolean
    Get
      Return m_sourceIncomingFileSet
    End Get
    Set(ByVal Value As Boolean)
      m_sourceIncomingFileSet = Value
    End Set
  End Property

  Public Property SourceFileSet() As FileSet
    Get
      Return m_sourceFileSet
    End Get
    Set(ByVal Value As FileSet)
      ' Never Nothing, so Find and Save can always enumerate it.
      If Value Is Nothing Then
        Throw New ImageConversionException("Property 'SourceFileSet' must not be set to Nothing.")
      Else
        m_sourceFileSet = Value
      End If
    End Set
  End Property

  Public Property TargetFormat() As ModuleImageFormat
      Get
          Return m_targetFormat
      End Get
      Set(ByVal Value As ModuleImageFormat)
          m_targetFormat = Value
      End Set
  End Property

  Public Property JpegExtension() As JpegExtension
    Get
      Return m_jpegExtension
    End Get
    Set(ByVal Value As JpegExtension)
      m_jpegExtension = Value
    End Set
  End Property

  Public Property OutputToSourceFolder() As Boolean
    Get
      Return m_outputToSourceFolder
    End Get
    Set(ByVal Value As Boolean)
      m_outputToSourceFolder = Value
    End Set
  End Property

  Public Property DestinationFolderPath() As String
    Get
      Return m_destinationFolderPath
    End Get
    Set(ByVal Value As String)
      ' Stored as "" rather than Nothing, so Find and ExecuteStep can call IndexOf and Length on
      ' it directly.
      If Value Is Nothing Then
        Value = ""
      End If
      m_destinationFolderPath = Value
    End Set
  End Property
#End Region

#Region "Private methods"
  Private Sub DefaultState()
    ' IMPORTANT:  The Load method depends on DefaultState initializing all properties.

    m_sourceIncomingFileSet = True
    m_sourceFileSet = New FileSet
    m_targetFormat = ModuleImageFormat.BMP
    m_jpegExtension = Callerel.ImageConversion.JpegExtension.Jpg
    m_outputToSourceFolder = True
    m_destinationFolderPath = ""
  End Sub
#End Region

#Region "Member variables"
  Private m_sourceIncomingFileSet As Boolean
  Private m_sourceFileSet As FileSet
  Private m_targetFormat As ModuleImageFormat
  Private m_jpegExtension As JpegExtension
  Private m_outputToSourceFolder As Boolean
  Private m_destinationFolderPath As String
#End Region

End Class
