' Represents a plain HTML document as a BaseDoc of type HTML_DOCUMENT, with no state of its own.
Imports System.Xml

Public Class HTMLDoc
    Inherits BaseDoc

    Public Sub New(ByVal dcUID As String, ByVal dcSrcFile As String, ByVal dcName As String, ByVal xn As XmlNode, ByVal mstFrame As MasterFrame)
        MyBase.New(dcUID, ENUM_DOC_TYPE.HTML_DOCUMENT, dcSrcFile, dcName, xn, mstFrame)
    End Sub

End Class
