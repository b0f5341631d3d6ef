' Exception raised by this module's settings loading and image conversion; the three constructors
' pass their arguments straight to Exception.
Imports System

Friend Class ImageConversionException : Inherits Exception

#Region "Contructors"
  Public Sub New()
    MyBase.New()
  End Sub

  Public Sub New(ByVal message As String)
    MyBase.New(message)
  End Sub

  Public Sub New(ByVal message As String, ByVal innerException As Exception)
    MyBase.New(message, innerException)
  End Sub
#End Region

End Class
