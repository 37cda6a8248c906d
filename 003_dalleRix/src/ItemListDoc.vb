' Represents a list-of-items document as a BaseDoc of type ITEM_LIST_DOCUMENT. It exposes a page
' template and search items through two interfaces, and also keeps an item template name and grid
' dimensions. Every value comes from constructor arguments passed through the public properties
' and fields.
Imports System.Xml
Imports SharedLib


Public Class ItemListDoc
    Inherits BaseDoc
    Implements ISearchable, IDocumentWithTemplate

    Public Property SearchItems() As SearchItemsCollection Implements ISearchable.SearchItems
        Get
            Return _searchItems
        End Get
        Set(ByVal Value As SearchItemsCollection)
            _searchItems = Value
        End Set
    End Property

    Public Property TemplateFile() As String Implements IDocumentWithTemplate.TemplateFile
        Get
            Return _templateFile
        End Get
        Set(ByVal Value As String)
            _templateFile = Value
        End Set
    End Property

    Private _searchItems As SharedLib.SearchItemsCollection
    Private _templateFile As String

    Public ItemTemplate As String
    ''' <summary>
    ''' The constructor replaces both initial values of 1 with its arguments, so a zero passed there
    ''' is the value that stays.
    ''' </summary>
    Public ItemsInRow As Integer = 1
    Public RowsPerPage As Integer = 1

    Public Sub New(ByVal dcUID As String, ByVal dcSrcFile As String, ByVal dcName As String, _
            ByVal xn As XmlNode, _
            ByVal dcTemplFile As String, ByVal dcItemTemplFile As String, ByVal itmsInRow As Integer, ByVal rwsPerPage As Integer, _
            ByVal dcSearchItems As SharedLib.SearchItemsCollection, ByVal mstFrame As MasterFrame)

        MyBase.New(dcUID, ENUM_DOC_TYPE.ITEM_LIST_DOCUMENT, dcSrcFile, dcName, xn, mstFrame)
        TemplateFile = dcTemplFile
        ItemTemplate = dcItemTemplFile
        ItemsInRow = itmsInRow
        RowsPerPage = rwsPerPage
        SearchItems = dcSearchItems
    End Sub

End Class
