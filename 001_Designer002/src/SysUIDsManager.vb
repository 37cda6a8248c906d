''' <summary>
''' Parses the given XML file once, at construction, and keeps the document.
''' </summary>
Public Class SysUidsManager

  Private _xdoc As Xml.XmlDocument

  Public Sub New(ByVal fileName As String)
    _xdoc = New Xml.XmlDocument
    _xdoc.Load(fileName)
  End Sub

  Public Function GetID() As String

  End Function

End Class
