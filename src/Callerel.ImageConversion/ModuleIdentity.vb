Imports System

Imports Callerel.DataBatcherModuleItf

''' <summary>
''' Base for both the config and runtime classes, so both report one identity.
''' </summary>
Friend MustInherit Class ModuleIdentity : Implements IModuleIdentity

#Region "IModuleIdentity members"
  ' Each module is identified by a GUID and has a friendly name and description.
  '
  ' These identifying properties are inherited by both the IModuleConfig and
  ' IModuleRuntime interfaces, meaning that all the DataBatcher modules in this
  ' assembly will have consistent identities.

  ReadOnly Property Id() As Guid Implements Callerel.DataBatcherModuleItf.IModuleIdentity.Id
    Get
      ' A fixed literal, so every instance and both derived classes return the same Id.
      Return New Guid("{2BCDB977-202C-457d-87C4-1E323236D4D6}")
    End Get
  End Property

  ReadOnly Property Version() As Version Implements Callerel.DataBatcherModuleItf.IModuleIdentity.Version
    Get
      Return New Version(1, 0, 0, 0)
    End Get
  End Property

  ReadOnly Property Name() As String Implements Callerel.DataBatcherModuleItf.IModuleIdentity.Name
    Get
      Return "Image Conversion"
    End Get
  End Property

  ReadOnly Property Description() As String Implements Callerel.DataBatcherModuleItf.IModuleIdentity.Description
    Get
      Return "Converts image files from one format to another.  Supported file types are " & _
          "BMP, GIF, JPEG, PNG and TIFF."
    End Get
  End Property
#End Region

End Class
