' Loads site settings and the list of books from one XML document, and finds table-of-contents
' neighbours of the document the master frame currently shows. Store's constructor reads the root
' attributes first, then the search setup items, then one Book per books/book element.
' GetNextTarget and GetPrevTarget walk the tocItem tree around the current document's node.
' PostbackRefProvider records the current book and document UIDs and builds postback script
' strings. PanelLayout, PanelCollection and OptionsCollection are small holder and lookup types.
Imports System.Xml
Imports SharedLib

Public Class Store
    Inherits System.Collections.CollectionBase

    Private _masterFrame As MasterFrame
    Private _xdoc As XmlDocument
    Private _smtpServerID As String
    Private _supportEmail As String
    Private _salesEmail As String
    ''' <summary>
    ''' Created at declaration, so it exists and stays empty when the XML has no search/searchItem
    ''' elements.
    ''' </summary>
    Private _searchSetup As New SharedLib.SearchSetupCollection
    Private _author As String
    Private _copyright As String

    Public ReadOnly Property SupportEmail() As String
        Get
            Return _supportEmail
        End Get
    End Property

    Public ReadOnly Property MyManager() As MasterFrame
        Get
            Return _masterFrame
        End Get
    End Property

    Public ReadOnly Property SalesEmail() As String
        Get
            Return _salesEmail
        End Get
    End Property

    Public ReadOnly Property SMTPServerID() As String
        Get
            Return _smtpServerID
        End Get
    End Property

    ''' <summary>
    ''' Collection of search setup items.
    ''' </summary>
    Public ReadOnly Property SearchSetup() As SharedLib.SearchSetupCollection
        Get
            Return _searchSetup
        End Get
    End Property

    Public ReadOnly Property Author() As String
        Get
            Return _author
        End Get
    End Property

    Public ReadOnly Property Copyright() As String
        Get
            Return _copyright
        End Get
    End Property

    Public Sub New(ByVal xdoc As XmlDocument, ByRef mf As MasterFrame)
        Dim elem As XmlNode
        Dim book As XmlNode

        _masterFrame = mf
        _xdoc = xdoc

        _smtpServerID = _xdoc.DocumentElement.Attributes("smtpServerID").Value
        _supportEmail = _xdoc.DocumentElement.Attributes("supportEmail").Value
        _salesEmail = _xdoc.DocumentElement.Attributes("salesEmail").Value
        _author = _xdoc.DocumentElement.Attributes("author").Value
        _copyright = _xdoc.DocumentElement.Attributes("copyright").Value

        'load search setup
        For Each elem In _xdoc.DocumentElement.SelectNodes("search/searchItem")
            ' Each searchItem needs uid, name and expression attributes. The uid goes through
            ' CInt, so "12" becomes 12, and non-numeric text throws InvalidCastException.
            _searchSetup.Add(New SharedLib.SearchSetupItem( _
                CInt(elem.Attributes("uid").Value), _
                elem.Attributes("name").Value, _
                elem.Attributes("expression").Value))
        Next elem

        'load all book items
        For Each book In _xdoc.DocumentElement.SelectNodes("books/book")
            ' The templateFile attribute goes through the frame's MapPath before reaching Book,
            ' along with the book element and the frame. List order follows element order.
            List.Add(New Book(book.Attributes("uid").Value, _
                                _masterFrame.MapPath(book.Attributes("templateFile").Value), _
                                book, _masterFrame))
        Next book
    End Sub

    Public ReadOnly Property XDoc() As XmlDocument
        Get
            Return _xdoc
        End Get
    End Property

    Public ReadOnly Property Item(ByVal idx As Integer) As Book
        Get
            Return CType(List.Item(idx), Book)
        End Get
    End Property

    ''' <summary>
    ''' Does a linear scan and returns the first book whose UID equals the argument, so with
    ''' duplicate UIDs the earlier book wins. Returns Nothing when no book matches.
    ''' </summary>
    Public ReadOnly Property Item(ByVal uid As String) As Book
        Get
            For Each bk As Book In List
                If bk.UID = uid Then
                    Return bk
                End If
            Next bk

            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' Starts at the parent of the current document's node. It first returns that node's first
    ''' visible tocItem child. Failing that, it returns its next visible sibling tocItem. Failing
    ''' that, it climbs through ancestors, testing each one's next visible sibling. The climb stops
    ''' at a match or once the node just tested is the current book's node, so the result can be
    ''' Nothing.
    ''' </summary>
    Public Function GetNextTarget() As XmlNode
        'GLOG item #5500
        Dim xnCurItem As XmlNode = _masterFrame.CurrentDoc.MyXMLNode.ParentNode
        Dim xnlTargets As XmlNodeList = xnCurItem.SelectNodes("tocItem[@visible='true']")

        If Not xnlTargets Is Nothing AndAlso xnlTargets.Count > 0 Then
            Return xnlTargets.Item(0)
        Else
            Dim xnNextTarget As XmlNode = xnCurItem.SelectSingleNode("following-sibling::tocItem[@visible='true']")
            If xnNextTarget Is Nothing Then
                'check parents
                Do
                    xnCurItem = xnCurItem.ParentNode
                    xnNextTarget = xnCurItem.SelectSingleNode("following-sibling::tocItem[@visible='true']")
                Loop While xnNextTarget Is Nothing AndAlso xnCurItem IsNot _masterFrame.CurrentBook.MyXMLNode
            End If
            Return xnNextTarget
        End If
    End Function

    ''' <summary>
    ''' Finds the previous visible tocItem in depth-first order. If the parent of the current node
    ''' has visible preceding siblings, it takes the nearest one and keeps descending into its last
    ''' visible child. Otherwise it returns the parent tocItem when visible, or Nothing.
    ''' </summary>
    Public Function GetPrevTarget() As XmlNode
        'GLOG item #5500
        Dim xnCurItem As XmlNode = _masterFrame.CurrentDoc.MyXMLNode.ParentNode

        Dim xnlPrev As XmlNodeList = xnCurItem.SelectNodes("preceding-sibling::tocItem[@visible='true']")
        Dim xnPrev As XmlNode

        If xnlPrev.Count > 0 Then
            Do
                ' SelectNodes returns preceding siblings in document order, so Count - 1 is the
                ' nearest one. For example, siblings A, B and the current node give B, then B's
                ' last visible child, and so on down.
                xnPrev = xnlPrev.Item(xnlPrev.Count - 1)
                xnlPrev = xnPrev.SelectNodes("tocItem[@visible='true']")
            Loop Until xnlPrev.Count = 0
        Else
            xnPrev = xnCurItem.SelectSingleNode("parent::tocItem[@visible='true']")
        End If
        Return xnPrev
    End Function

End Class

''' <summary>
''' The UIDs are copied once in the constructor, so the getSelected functions report the selection
''' at creation time even if the frame's current book or document later changes.
''' </summary>
Public Class PostbackRefProvider
    Private _masterFrame As MasterFrame
    Private _selectedBookUID As String
    Private _selectedDocUID As String

    Public Sub New(ByVal mstFrame As MasterFrame)
        _masterFrame = mstFrame

        _selectedBookUID = mstFrame.CurrentBook.UID
        _selectedDocUID = mstFrame.CurrentDoc.UID
    End Sub

    ''' <summary>
    ''' Gets a postback reference from the frame's page with the frame as the event target. The cmd,
    ''' target and params values are packed by ConvertArguments. A semicolon is appended when
    ''' missing, so references can be joined as script statements. An empty result is returned
    ''' unchanged.
    ''' </summary>
    Public Function getPostbackRef(ByVal cmd As String, ByVal target As String, ByVal params As String) As String
        Dim postbackRef As String
        postbackRef = _masterFrame.Page.GetPostBackEventReference(_masterFrame, SharedLib.UtilityFunctions.ConvertArguments(cmd, target, params))
        If postbackRef <> String.Empty AndAlso postbackRef.Chars(postbackRef.Length - 1) <> ";"c Then
            postbackRef &= ";"
        End If

        Return postbackRef
    End Function

    Public Function getSelectedBookUID() As String
        Return _selectedBookUID
    End Function

    Public Function getSelectedDocUID() As String
        Return _selectedDocUID
    End Function

    ''' <summary>
    ''' Returns the string form of a CommandTarget built from the three UIDs, in the order given.
    ''' </summary>
    Public Function createCommandTarget(ByVal bkUID As String, ByVal dcUID As String, ByVal emUID As String) As String
        Dim ct As New SharedLib.CommandTarget(bkUID, dcUID, emUID)
        Return ct.ToString()
    End Function

    Public Function getVPA(ByVal name As String) As String
        Return SharedLib.UtilityFunctions.CreateVPAddress(name)
    End Function

    ''' <summary>
    ''' Reads the current document's vpSupport attribute through CBool, so "true" gives True and
    ''' unconvertible text throws. Returns False when there is no current document, no XML node or
    ''' no such attribute.
    ''' </summary>
    Public Function vpSupport() As Boolean
        'GLOG item #1956
        Dim MyDoc As BaseDoc = _masterFrame.CurrentDoc
        If MyDoc Is Nothing OrElse MyDoc.MyXMLNode Is Nothing _
                    OrElse MyDoc.MyXMLNode.Attributes("vpSupport") Is Nothing Then
            'need to check for nothings -
            'this fixes the erroneous "no views available" output
            'on template view that occurs the first time that
            'the templates view is opened
            Return False
        ElseIf MyDoc.MyXMLNode.Attributes("vpSupport") IsNot Nothing Then
            Return CBool(MyDoc.MyXMLNode.Attributes("vpSupport").Value())
        Else
            Return False
        End If
    End Function
End Class

''' <summary>
''' Public, mutable fields describing a panel's sizes, colours and background images. Clone gives
''' callers an independent copy.
''' </summary>
Public Class PanelLayout
    Implements System.ICloneable

    Public BorderWidth As Integer
    Public TitleHeight As Integer
    Public BorderColor As System.Drawing.Color
    Public BackgroundColor As System.Drawing.Color
    Public TitleBackgroundColor As System.Drawing.Color
    Public TitleForeColor As System.Drawing.Color
    Public SelectedForeColor As System.Drawing.Color
    Public TitleBackgroundImageFile As String
    Public PanelBackgroundImageFile As String

    Public Sub New(ByVal bordWidth As Integer, _
                   ByVal titHeight As Integer, _
                   ByVal bordColor As System.Drawing.Color, _
                   ByVal bgColor As System.Drawing.Color, _
                   ByVal titBgColor As System.Drawing.Color, _
                   ByVal titForeColor As System.Drawing.Color, _
                   ByVal selForeColor As System.Drawing.Color, _
                   ByVal TitBackgroundImageFile As String, _
                   ByVal PanBackgroundImageFile As String)
        BorderWidth = bordWidth
        TitleHeight = titHeight
        BackgroundColor = bgColor
        BorderColor = bordColor
        SelectedForeColor = selForeColor
        TitleBackgroundColor = titBgColor
        TitleForeColor = titForeColor
        TitleBackgroundImageFile = TitBackgroundImageFile
        PanelBackgroundImageFile = PanBackgroundImageFile
    End Sub

    ''' <summary>
    ''' Copies every field through the constructor. Color is a value type and strings are immutable,
    ''' so nothing mutable is shared with the original.
    ''' </summary>
    Public Function Clone() As Object Implements System.ICloneable.Clone
        Return New PanelLayout(Me.BorderWidth, _
                                Me.TitleHeight, _
                                Me.BorderColor, _
                                Me.BackgroundColor, _
                                Me.TitleBackgroundColor, _
                                Me.TitleForeColor, _
                                Me.SelectedForeColor, _
                                Me.TitleBackgroundImageFile, _
                                Me.PanelBackgroundImageFile)
    End Function
End Class

Public Class PanelCollection
    Inherits System.Collections.CollectionBase

    Public Sub New()
        MyBase.New()
    End Sub

    Public Sub Add(ByVal pnl As BasePanel)
        Me.List.Add(pnl)
    End Sub

    Public ReadOnly Property Item(ByVal idx As Integer) As BasePanel
        Get
            Return CType(List.Item(idx), BasePanel)
        End Get
    End Property

    ''' <summary>
    ''' Matches on the panel's ID. The first match wins, and Nothing is returned when none match.
    ''' </summary>
    Public ReadOnly Property Item(ByVal uid As String) As BasePanel
        Get
            For Each pnl As BasePanel In List
                If pnl.ID = uid Then
                    Return pnl
                End If
            Next pnl

            Return Nothing
        End Get
    End Property
End Class

Public Class OptionsCollection
    Inherits System.Collections.Specialized.NameValueCollection

    ''' <summary>
    ''' Adds one pair per option child element, and a Nothing node leaves the collection empty.
    ''' NameValueCollection joins repeated names with commas, so two options named a with values 1
    ''' and 2 read back as "1,2".
    ''' </summary>
    Public Sub New(ByRef xOptionsNode As System.Xml.XmlNode)
        Dim xNode As System.Xml.XmlNode

        If Not xOptionsNode Is Nothing Then
            For Each xNode In xOptionsNode.SelectNodes("option")
                Add(xNode.Attributes("name").Value, xNode.Attributes("value").Value)
            Next
        End If
    End Sub
End Class
