' Defines two document kinds built on BaseDoc. XMLDoc adds a template file name and a set of
' search items, while WebControlDoc adds nothing of its own. Each constructor passes its UID,
' source file, name, XML node and frame to the base constructor with a fixed document-type tag, so
' the caller chooses the type by choosing the class.
Imports System.Xml

Public Class XMLDoc
    Inherits dalleRix.BaseDoc
    Implements ISearchable
    Implements IDocumentWithTemplate

    Private _searchItems As SharedLib.SearchItemsCollection
    Private _templateFile As String

    ''' <summary>
    ''' Search items contained in this document.
    ''' </summary>
    Public Property SearchItems() As SharedLib.SearchItemsCollection Implements ISearchable.SearchItems
        Get
            Return _searchItems
        End Get
        Set(ByVal Value As SharedLib.SearchItemsCollection)
            _searchItems = Value
        End Set
    End Property

    ''' <summary>
    ''' Gets/sets the template file name that this document is based upon.
    ''' </summary>
    Public Property TemplateFile() As String Implements IDocumentWithTemplate.TemplateFile
        Get
            Return _templateFile
        End Get
        Set(ByVal Value As String)
            _templateFile = Value
        End Set
    End Property

    Public Sub New(ByVal dcUID As String, ByVal dcSrcFile As String, ByVal dcName As String, _
                    ByVal xn As XmlNode, ByVal dcTemplFile As String, _
                    ByVal dcSearchItems As SharedLib.SearchItemsCollection, _
                    ByVal mstFrame As dalleRix.MasterFrame)

        ' The base constructor runs first, so the template file and search items are assigned only
        ' after the base state is set. Both are stored as given, without checking for Nothing.
        MyBase.New(dcUID, BaseDoc.ENUM_DOC_TYPE.XML_DOCUMENT, dcSrcFile, dcName, xn, mstFrame)
        TemplateFile = dcTemplFile
        SearchItems = dcSearchItems
    End Sub
End Class

Public Class WebControlDoc
    Inherits BaseDoc

    Public Sub New(ByVal dcUID As String, ByVal dcSrcFile As String, ByVal dcName As String, _
                    ByVal xn As XmlNode, ByVal mstFrame As dalleRix.MasterFrame)
        MyBase.New(dcUID, BaseDoc.ENUM_DOC_TYPE.WEB_CONTROL, dcSrcFile, dcName, xn, mstFrame)
    End Sub
End Class
