' Builds, from one book's XML node, a list of document objects, one per toc entry, and serves them
' back by position or by UID. The constructor reads each doc element's attributes, maps file paths
' through the shared MasterFrame, and uses the type attribute to choose which BaseDoc subclass to
' construct. Search item UIDs for XML and item-list documents come from LoadSearchItems. BaseDoc
' is an XmlDocument that keeps the entry's metadata and reads its source file only when Load or
' GetElement first asks for it.
Imports System.Xml

Public Class Book
    Inherits CollectionBase

    Private _uid As String
    Private _templateFile As String
    Private _myXMLNode As XmlNode

    ''' <summary>
    ''' Used for MapPath on every file attribute and handed on to every document the constructor
    ''' builds.
    ''' </summary>
    Private _masterFrame As MasterFrame

    Public Property UID() As String
        Get
            Return _uid
        End Get
        Set(ByVal Value As String)
            _uid = Value
        End Set
    End Property

    Public Property TemplateFile() As String
        Get
            Return _templateFile
        End Get
        Set(ByVal Value As String)
            _templateFile = Value
        End Set
    End Property

    Public Property MyXMLNode() As XmlNode
        Get
            Return _myXMLNode
        End Get
        Set(ByVal Value As XmlNode)
            _myXMLNode = Value
        End Set
    End Property

    Public Sub New(ByVal bookUID As String, _
                    ByVal bookTemplateFile As String, _
                    ByVal bookXMLNode As XmlNode, _
                    ByVal mstFrame As MasterFrame)

        Dim objDoc As BaseDoc
        Dim sDocUID As String
        Dim sSrcFile As String
        Dim sDocName As String
        Dim iDcType As BaseDoc.ENUM_DOC_TYPE
        Dim sDcTmplFile As String
        Dim sItemTmplFile As String

        _uid = bookUID
        _templateFile = bookTemplateFile
        _myXMLNode = bookXMLNode
        _masterFrame = mstFrame

        ' The XPath finds doc elements under tocItem at any depth below toc, in document order, so
        ' list indexes follow that order. The type, uid, sourceFile and name attributes must all
        ' be present, or reading .Value throws.
        For Each objXN As XmlNode In bookXMLNode.SelectNodes("toc//tocItem/doc")
            'Document type is determined by p_type
            iDcType = CType(System.Enum.Parse(GetType(BaseDoc.ENUM_DOC_TYPE), objXN.Attributes("type").Value), BaseDoc.ENUM_DOC_TYPE)

            'Load Document UID
            sDocUID = objXN.Attributes("uid").Value

            'Load Source File, if not a web control
            sSrcFile = objXN.Attributes("sourceFile").Value
            ' A web control's source is kept exactly as written, while every other type is mapped
            ' to a physical path.
            If iDcType <> BaseDoc.ENUM_DOC_TYPE.WEB_CONTROL Then
                sSrcFile = _masterFrame.MapPath(sSrcFile)
            End If

            'Load Label
            sDocName = objXN.Attributes("name").Value

            'Load Template File
            If objXN.Attributes("templateFile") IsNot Nothing Then
                ' templateFile is optional; when it is absent, Nothing is passed on to the
                ' document.
                sDcTmplFile = _masterFrame.MapPath(objXN.Attributes("templateFile").Value)
            Else
                sDcTmplFile = Nothing
            End If

            Select Case iDcType
                Case BaseDoc.ENUM_DOC_TYPE.HTML_DOCUMENT
                    'read in this type of document: plain HTML and nothing else
                    objDoc = New HTMLDoc(sDocUID, sSrcFile, sDocName, objXN, _masterFrame)
                    Exit Select
                ' Item lists also need itemTemplateFile, itemsInRow and rowsPerPage; CType turns
                ' e.g. "3" into 3 and throws on non-numeric text.
                Case BaseDoc.ENUM_DOC_TYPE.ITEM_LIST_DOCUMENT
                    Dim iItemCnt As Integer
                    Dim iRowCnt As Integer

                    'load item template file
                    sItemTmplFile = _masterFrame.MapPath(objXN.Attributes("itemTemplateFile").Value)

                    'load item-count and row count per page
                    iItemCnt = CType(objXN.Attributes("itemsInRow").Value, Integer)
                    iRowCnt = CType(objXN.Attributes("rowsPerPage").Value, Integer)

                    'read in this type of document: A number of items, displayed in some
                    'fashion on one or more pages, according to itemTemplateFile
                    objDoc = New ItemListDoc(sDocUID, sSrcFile, sDocName, objXN, sDcTmplFile, sItemTmplFile, _
                                             iItemCnt, iRowCnt, LoadSearchItems(objXN), _
                                             _masterFrame)
                    Exit Select
                Case BaseDoc.ENUM_DOC_TYPE.WEB_CONTROL
                    'read in this type of document: a compiled web custom control
                    objDoc = New WebControlDoc(sDocUID, sSrcFile, sDocName, objXN, _masterFrame)
                    Exit Select
                Case BaseDoc.ENUM_DOC_TYPE.XML_DOCUMENT
                    'read in this type of document: an arbitrary XML Document
                    objDoc = New XMLDoc(sDocUID, sSrcFile, sDocName, objXN, sDcTmplFile, LoadSearchItems(objXN), _masterFrame)
                    Exit Select
            End Select

            'Add our Document to the collection
            List.Add(objDoc)
        Next
    End Sub

    ''' <summary>
    ''' Reads search/searchItem uid attributes as integers, in document order; with no search child
    ''' the result is an empty collection, not Nothing.
    ''' </summary>
    Private Function LoadSearchItems(ByVal xnDoc As XmlNode) As SharedLib.SearchItemsCollection
        Dim xn As XmlNode = xnDoc.SelectSingleNode("search")
        Dim sitm As SharedLib.SearchItemsCollection = New SharedLib.SearchItemsCollection()

        If xn IsNot Nothing Then
            For Each xnChild As XmlNode In xn.SelectNodes("searchItem")
                sitm.Add(CType(xnChild.Attributes("uid").Value, Integer))
            Next
        End If

        Return sitm
    End Function

    ''' <summary>
    ''' An index outside 0 to Count-1 throws from the underlying list.
    ''' </summary>
    Public Function Item(ByVal idx As Integer) As BaseDoc
        Return CType(List(idx), BaseDoc)
    End Function

    ''' <summary>
    ''' Linear scan that returns the first document whose UID equals the argument, or Nothing;
    ''' callers that dereference the result need the UID to exist.
    ''' </summary>
    Public Function Item(ByVal uid As String) As BaseDoc
        Dim objDoc As BaseDoc
        For Each objDoc In List
            If objDoc.UID = uid Then
                Return objDoc
            End If
        Next
        'not found
        Return Nothing
    End Function
End Class

''' <summary>
''' Wraps one toc entry: the public fields keep its metadata, and the inherited XmlDocument holds
''' the content once Load has run.
''' </summary>
Public Class BaseDoc
    Inherits XmlDocument

    Public Enum ENUM_DOC_TYPE
        XML_DOCUMENT
        ITEM_LIST_DOCUMENT
        WEB_CONTROL
        HTML_DOCUMENT
    End Enum

    Private _uid As String
    ''' <summary>
    ''' Set only after a successful MyBase.Load, so if a load throws, the next call tries again.
    ''' </summary>
    Private _isLoaded As Boolean = False
    Private _masterFrame As MasterFrame

    Public DocType As ENUM_DOC_TYPE
    Public SourceFile As String
    Public Label As String
    Public MyXMLNode As XmlNode

    Public Property UID() As String
        Get
            Return _uid
        End Get
        Set(ByVal Value As String)
            _uid = Value
        End Set
    End Property

    Public Sub New(ByVal dcUID As String, _
                   ByVal dcType As ENUM_DOC_TYPE, _
                   ByVal dcSrcFile As String, _
                   ByVal dcName As String, _
                   ByVal xn As XmlNode, _
                   ByVal mstFrame As MasterFrame)

        _uid = dcUID
        _masterFrame = mstFrame

        DocType = dcType
        SourceFile = dcSrcFile
        Label = dcName
        MyXMLNode = xn
    End Sub

    ''' <summary>
    ''' Loads the document if needed, then returns the first element anywhere in it whose uid
    ''' attribute matches, or Nothing.
    ''' </summary>
    Public Function GetElement(ByVal uid As String) As XmlNode
        Load()
        Return DocumentElement.SelectSingleNode(String.Format("//*[@uid='{0}']", uid))
    End Function

    ''' <summary>
    ''' Reads SourceFile at most once per instance; the search code calls this before running XPath
    ''' against DocumentElement.
    ''' </summary>
    Friend Sub Load()
        If Not _isLoaded Then
            MyBase.Load(SourceFile)
            _isLoaded = True
        End If


    End Sub

End Class
