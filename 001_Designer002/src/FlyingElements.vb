' Defines two project tree elements: Doc, which holds one web document's settings, and
' BooksCollection, a container node for Book children that cannot be deleted. Doc saves itself in
' two matched pairs, SaveAttributes/LoadAttributes for scalar settings and
' SaveInnerText/LoadInnerText for search item uids, so each writer must stay in step with its
' reader. DocumentType decides which context menu entries Doc offers, which checks Validate
' applies and whether OnDelete also removes the per-item virtual page files listed in the source
' XML. The editing commands start external editors named in application settings and then mark the
' project dirty.
Imports System.IO
Imports System.Xml
Imports SharedLib
Imports System.ComponentModel
Imports System.Drawing.Design
''' <summary>
''' The node label (Text) doubles as the document name, and every virtual page address is derived
''' from it through CreateVPAddress.
''' </summary>
Public Class Doc
    Inherits BaseElement
    Implements IObjectWithUID, SharedLib.ISearchable
    Implements IObjectWithName

    ''' <summary>
    ''' These strings are both the menu captions added in UpdateContextMenu and the keys that
    ''' OnMenuItemClick matches with Select Case, so they must stay distinct from one another.
    ''' </summary>
    Public Const ITEM_EDIT_XML_SRC As String = "Edit XML Source"
    Public Const ITEM_EDIT_HTML_SRC As String = "Edit HTML Source"
    Public Const ITEM_EDIT_WEBCONTROL_SRC As String = "Edit WebControl Source"
    Public Const ITEM_EDIT_TMPL As String = "Edit Document Template"
    Public Const ITEM_EDIT_LIST_TMPL As String = "Edit List Template"
    Public Const ITEM_EDIT_ITEM_TMPL As String = "Edit Item Template"
    Public Const TAG_NAME As String = "doc"

    ''' <summary>
    ''' Members are saved by name through ToString and read back with Enum.Parse, so renaming a
    ''' member stops older project files from loading.
    ''' </summary>
    Public Enum ENUM_DOC_TYPE
        XML_DOCUMENT
        ITEM_LIST_DOCUMENT
        WEB_CONTROL
        HTML_DOCUMENT
    End Enum

    Private _uid As String
    Private _documentType As ENUM_DOC_TYPE
    Private _sourceFile As String
    Private _templateFile As String
    Private _itemTemplateFile As String
    ''' <summary>
    ''' Both paging counts start at 1 and are written to file as plain integers.
    ''' </summary>
    Private _itemsInRow As Integer = 1
    Private _rowsPerPage As Integer = 1
    ''' <summary>
    ''' Created on first read of SearchItems, so callers always get a collection rather than
    ''' Nothing.
    ''' </summary>
    Private _searchItems As SearchItemsCollection
    ''' <summary>
    ''' Virtual page support starts enabled for new documents.
    ''' </summary>
    Private _vpSupport As Boolean = True
    Private _title, _description, _keywords, _helpText As String

    'Returns the uid of this node
    Public Property UID() As String Implements IObjectWithUID.UID
        Get
            Return _uid
        End Get
        Set(ByVal Value As String)
            _uid = Value
        End Set
    End Property

    'Returns the name of this node
    Public Property Name() As String Implements IObjectWithName.Name
        Get
            ' Reads and writes the node label, so renaming the node in the tree also changes the
            ' virtual page address and the Title and Description fallbacks.
            Return Me.Text
        End Get
        Set(ByVal Value As String)
            Me.Text = Value
        End Set
    End Property


    <Category("Properties"), Browsable(True), Description("Type of the underlaying document, select from the list")> _
    Public Property DocumentType() As ENUM_DOC_TYPE
        Get
            Return _documentType
        End Get
        Set(ByVal Value As ENUM_DOC_TYPE)
            _documentType = Value
        End Set
    End Property

    <Category("Properties"), Browsable(True), Description("Source file for this document"), Editor(GetType(UITE_ProjectFile), GetType(UITypeEditor))> _
    Public Property SourceFile() As String
        Get
            Return _sourceFile
        End Get
        Set(ByVal Value As String)
            _sourceFile = Value
        End Set
    End Property

    <Category("Properties"), Browsable(True), Description("XSLT Template to apply to source fuile"), Editor(GetType(UITE_ProjectFile), GetType(UITypeEditor))> _
    Public Property TemplateFile() As String
        Get
            Return _templateFile
        End Get
        Set(ByVal Value As String)
            _templateFile = Value
        End Set
    End Property

    ''' <summary>
    ''' Holds the uids of the document's search items; SaveInnerText and LoadInnerText persist it.
    ''' </summary>
    Public Property SearchItems() As SearchItemsCollection Implements SharedLib.ISearchable.SearchItems
        Get
            If _searchItems Is Nothing Then _searchItems = New SearchItemsCollection
            Return _searchItems
        End Get
        Set(ByVal Value As SearchItemsCollection)
            _searchItems = Value
        End Set
    End Property

    <Category("Properties"), Browsable(True), Description("Item template file (Used with ITEM_LIST_DOCUMENT only)"), Editor(GetType(UITE_ProjectFile), GetType(UITypeEditor))> _
    Public Property ItemTemplateFile() As String
        Get
            Return _itemTemplateFile
        End Get
        Set(ByVal Value As String)
            _itemTemplateFile = Value
        End Set
    End Property

    <Category("Properties"), Browsable(True), Description("Items in row (Template)")> _
    Public Property ItemsInRow() As Integer
        Get
            Return _itemsInRow
        End Get
        Set(ByVal Value As Integer)
            _itemsInRow = Value
        End Set
    End Property

    <Category("Properties"), Browsable(True), Description("Items per page (Template)")> _
    Public Property RowsPerPage() As Integer
        Get
            Return _rowsPerPage
        End Get
        Set(ByVal Value As Integer)
            _rowsPerPage = Value
        End Set
    End Property

    ''' <summary>Implements VP Support</summary>
    <Category("Properties"), Browsable(True), Description("Enable Virtual Page Support (To make this document visible by search engines")> _
    Public Property EnableVirtualPageSupport() As Boolean
        Get
            Return _vpSupport
        End Get
        Set(ByVal Value As Boolean)
            _vpSupport = Value
        End Set
    End Property

    ''' <summary>Returns the VP Address</summary>
    <Category("Properties"), Browsable(True), [ReadOnly](True), Description("Address of virtual page to be created. Virtual Page Support has to be enabled to see this field.")> _
    Public ReadOnly Property VirtualPage() As String
        Get
            ' When support is off the property shows an empty string, although SaveAttributes
            ' still writes a computed vpAddress.
            If _vpSupport Then Return SharedLib.UtilityFunctions.CreateVPAddress(Me.Name) Else Return String.Empty
        End Get
    End Property

    <Category("Properties"), Browsable(True), Description("Text to use in webpage TITLE tag.")> _
    Public Property Title() As String
        Get
            ' VB's = treats Nothing as equal to String.Empty, so an unset title also falls back to
            ' Name; only the field is saved, so the fallback never reaches the file.
            If _title = String.Empty Then Return Name Else Return _title
        End Get
        Set(ByVal Value As String)
            _title = Value
        End Set
    End Property

    <Category("Properties"), Browsable(True), Description("Description to use in DESCRIPTION metatag")> _
    Public Property Description() As String
        Get
            ' Same fallback as Title: an unset or empty description reads as Name, but
            ' SaveAttributes writes the raw field.
            If _description = String.Empty Then Return Name Else Return _description
        End Get
        Set(ByVal Value As String)
            _description = Value
        End Set
    End Property

    <Category("Properties"), Browsable(True), Description("Keywords to use in KEYWORDS metatag")> _
    Public Property Keywords() As String
        Get
            Return _keywords
        End Get
        Set(ByVal Value As String)
            _keywords = Value
        End Set
    End Property
    <Category("Properties"), Browsable(True), Description("A field to use for custom user needs")> _
    Public Property HelpText() As String
        Get
            Return _helpText
        End Get
        Set(ByVal Value As String)
            _helpText = Value
        End Set
    End Property

    ''' <summary>Class constructor initialize the icon index</summary>
    Sub New()
        ImageIndex = 3
        SelectedImageIndex = 8
        TagName = TAG_NAME
        ' Gives a new document its default name, which feeds the virtual page address until the
        ' user renames it.
        Me.Text = "Web Document"
        IsEditMenuNeeded = True
    End Sub

#Region " Save/Load code "
    ''' <summary>Save element's attributes to file</summary>
    ''' <returns>XML String containing node's attributes</returns>
    Friend Overrides Function SaveAttributes() As String
        ' The base class's attributes come first, and this document's own attributes are appended
        ' after them.
        Dim sXml As String = MyBase.SaveAttributes
        sXml += SharedLib.UtilityFunctions.SaveAttribute("type", Me.DocumentType.ToString)
        sXml += SharedLib.UtilityFunctions.SaveAttribute("sourceFile", _sourceFile)
        sXml += SharedLib.UtilityFunctions.SaveAttribute("templateFile", _templateFile)
        sXml += SharedLib.UtilityFunctions.SaveAttribute("itemTemplateFile", _itemTemplateFile)
        sXml += SharedLib.UtilityFunctions.SaveAttribute("itemsInRow", _itemsInRow.ToString)
        sXml += SharedLib.UtilityFunctions.SaveAttribute("rowsPerPage", _rowsPerPage.ToString)
        ' Lower-case "true" or "false" is written, and LoadAttributes reads it back with CBool.
        sXml += SharedLib.UtilityFunctions.SaveAttribute("vpSupport", _vpSupport.ToString.ToLower)
        ' The address is computed from the current name whether or not vpSupport is on.
        sXml += SharedLib.UtilityFunctions.SaveAttribute("vpAddress", SharedLib.UtilityFunctions.CreateVPAddress(Me.Name))
        sXml += SharedLib.UtilityFunctions.SaveAttribute("keywords", _keywords)
        sXml += SharedLib.UtilityFunctions.SaveAttribute("description", _description)
        sXml += SharedLib.UtilityFunctions.SaveAttribute("title", _title)
        ' Help text is HtmlEncoded here and decoded in LoadAttributes; for example "a<b" is stored
        ' as "a&lt;b".
        sXml += SharedLib.UtilityFunctions.SaveAttribute("helpText", System.Web.HttpUtility.HtmlEncode(_helpText))
        Return sXml
    End Function

    ''' <summary>Load element's attribures</summary>
    ''' <param name="xn">XmlNode where attributes reside</param>
    Friend Overrides Sub LoadAttributes(ByVal xn As XmlNode)
        ' Every attribute read below is required: a missing one makes the Attributes lookup return
        ' Nothing and the .Value access throws.
        MyBase.LoadAttributes(xn)
        ' The saved string must exactly match a member name of ENUM_DOC_TYPE, or Enum.Parse
        ' throws.
        _documentType = CType(System.Enum.Parse(GetType(ENUM_DOC_TYPE), xn.Attributes("type").Value), ENUM_DOC_TYPE)
        _sourceFile = xn.Attributes("sourceFile").Value
        _templateFile = xn.Attributes("templateFile").Value
        _itemTemplateFile = xn.Attributes("itemTemplateFile").Value
        _itemsInRow = CInt(xn.Attributes("itemsInRow").Value)
        _rowsPerPage = CInt(xn.Attributes("rowsPerPage").Value)
        ' The saved "true" or "false" converts back through CBool; any other text makes the
        ' conversion throw.
        _vpSupport = CBool(xn.Attributes("vpSupport").Value)
        _keywords = xn.Attributes("keywords").Value
        _description = xn.Attributes("description").Value
        _title = xn.Attributes("title").Value
        ' Reverses the HtmlEncode applied in SaveAttributes.
        _helpText = System.Web.HttpUtility.HtmlDecode(xn.Attributes("helpText").Value)
    End Sub

    ''' <summary>Let elments save inner text.  Example: document can save source file(s) here </summary>
    ''' <returns>Innner text (XML String) to be saved</returns>
    ''' <remarks>document will save its search items here</remarks>
    Friend Overrides Function SaveInnerText() As String
        Dim innerText As String
        ' Reading SearchItems creates the collection if it is missing, so this count check never
        ' meets Nothing.
        If Me.SearchItems.Count > 0 Then
            innerText += "<search>"
            Dim si As Integer
            For Each si In Me.SearchItems
                ' Each uid becomes one empty searchItem element, so uids 4 and 9 give
                ' <search><searchItem …4…/><searchItem …9…/></search>.
                innerText += "<searchItem" + SharedLib.UtilityFunctions.SaveAttribute(ATTRIBUTE_UID, si) + "/>"
            Next
            innerText += "</search>"
        End If
        ' With no search items nothing is appended, so the returned string is Nothing.
        Return innerText
    End Function

    ''' <summary>Let elments load inner text.  Example: document can load source file(s) here </summary>
    ''' <param name="xnDoc">XmlNode to load inner text from</param>
    ''' <remarks>Document will load its search items here</remarks>
    Friend Overrides Sub LoadInnerText(ByVal xnDoc As Xml.XmlNode)
        ' Documents saved without search items have no search element, and they load with an empty
        ' collection.
        Dim xnSearchItems As XmlNode = xnDoc.SelectSingleNode("search")
        If Not xnSearchItems Is Nothing Then
            Dim xsi As XmlNode
            For Each xsi In xnSearchItems.SelectNodes("searchItem")
                ' Uids are added to whatever SearchItems already holds; nothing is cleared first.
                Me.SearchItems.Add(CInt(xsi.Attributes(ATTRIBUTE_UID).Value))
            Next
        End If
    End Sub

    ''' <summary>Make sure that VP file's going to be deleted</summary>
    Public Overrides Sub OnDelete()
        ' With virtual page support off, neither the document's page nor the item pages are
        ' deleted.
        If Not Me.EnableVirtualPageSupport Then Exit Sub
        ' The page file path is the project folder, a backslash and the address derived from the
        ' current name.
        Dim sFileToDelete As String = MyStore.MyProject.PathToProjectFolder + "\" + SharedLib.UtilityFunctions.CreateVPAddress(Me.Name)
        If System.IO.File.Exists(sFileToDelete) Then System.IO.File.Delete(sFileToDelete)
        'Also, if doc is the DOC_TYPE_LIST, delete Item VP files
        If Me.DocumentType = ENUM_DOC_TYPE.ITEM_LIST_DOCUMENT Then
            ' For list documents, SourceFile names an XML file whose root children each have their
            ' own virtual page.
            Dim xd As New XmlDocument, xn As XmlNode
            sFileToDelete = MyStore.MyProject.ConvertPath2Absolute(Me.SourceFile)
            If System.IO.File.Exists(sFileToDelete) Then
                xd.Load(sFileToDelete)
                ' Walks every element child of the root element; the file is skipped entirely if
                ' it does not exist.
                For Each xn In xd.DocumentElement.SelectNodes("child::*")
                    ' An item's page address comes from its name attribute when present and from
                    ' its uid otherwise, matching how item pages are named here.
                    If xn.Attributes(ATTRIBUTE_NAME) Is Nothing Then
                        sFileToDelete = xn.Attributes(ATTRIBUTE_UID).Value
                    Else
                        sFileToDelete = xn.Attributes(ATTRIBUTE_NAME).Value
                    End If
                    sFileToDelete = MyStore.MyProject.PathToProjectFolder + _
                    "\" + SharedLib.UtilityFunctions.CreateVPAddress(sFileToDelete)
                    If System.IO.File.Exists(sFileToDelete) Then System.IO.File.Delete(sFileToDelete)
                Next
            End If
        End If
    End Sub
#End Region

#Region " Validation and Context Menu code "
    ''' <summary>Validate this element</summary>
    ''' <returns>If the SourceFile property is set and sourcefile exist, returns True; False otherwise</returns>
    Public Overrides Function Validate() As Boolean
        ' Checks run in order, and the first failure selects this node in the tree, shows a
        ' message and returns False before the base validation runs.
        If Me.SourceFile = String.Empty Then
            Me.Treeview.SelectedNode = Me
            MsgBox("SourceFile property not set", MsgBoxStyle.Exclamation)
            Return False
        ElseIf Not File.Exists(MyStore.MyProject.ConvertPath2Absolute(SourceFile)) Then
            Me.Treeview.SelectedNode = Me
            MsgBox("SourceFile does not exist", MsgBoxStyle.Exclamation)
            Return False
        End If
        ' Only XML and item list documents need an XSLT template; HTML and web control documents
        ' skip this check.
        If (Me.DocumentType = ENUM_DOC_TYPE.ITEM_LIST_DOCUMENT Or Me.DocumentType = ENUM_DOC_TYPE.XML_DOCUMENT) And Me.TemplateFile = String.Empty Then
            Me.Treeview.SelectedNode = Me
            MsgBox("TemplateFile property not set", MsgBoxStyle.Exclamation)
            Return False
        End If

        If Me.DocumentType = ENUM_DOC_TYPE.ITEM_LIST_DOCUMENT And Me.ItemTemplateFile = String.Empty Then
            Me.Treeview.SelectedNode = Me
            MsgBox("ItemTemplateFile property not set", MsgBoxStyle.Exclamation)
            Return False
        End If
        ' The base class's validation runs only after every check for this document has passed.
        Return MyBase.Validate()
    End Function

    ''' <summary>Update Context Menu options</summary>
    ''' <param name="cm">ContextMenu to update</param>
    Friend Overrides Sub UpdateContextMenu(ByRef cm As System.Windows.Forms.ContextMenu)
        MyBase.UpdateContextMenu(cm)

        ' A separator always follows the base menu entries, even for a type that adds nothing
        ' after it.
        cm.MenuItems.Add(New MenuItem("-"))
        ' XML documents get source and template entries, item lists also get the item template
        ' entry, and HTML and web control documents get a source entry only.
        Select Case Me.DocumentType
            Case ENUM_DOC_TYPE.HTML_DOCUMENT
                cm.MenuItems.Add(New MenuItem(ITEM_EDIT_HTML_SRC, AddressOf OnMenuItemClick))
            Case ENUM_DOC_TYPE.ITEM_LIST_DOCUMENT
                cm.MenuItems.Add(New MenuItem(ITEM_EDIT_XML_SRC, AddressOf OnMenuItemClick))
                cm.MenuItems.Add(New MenuItem(ITEM_EDIT_LIST_TMPL, AddressOf OnMenuItemClick))
                cm.MenuItems.Add(New MenuItem(ITEM_EDIT_ITEM_TMPL, AddressOf OnMenuItemClick))
            Case ENUM_DOC_TYPE.WEB_CONTROL
                cm.MenuItems.Add(New MenuItem(ITEM_EDIT_WEBCONTROL_SRC, AddressOf OnMenuItemClick))
            Case ENUM_DOC_TYPE.XML_DOCUMENT
                cm.MenuItems.Add(New MenuItem(ITEM_EDIT_XML_SRC, AddressOf OnMenuItemClick))
                cm.MenuItems.Add(New MenuItem(ITEM_EDIT_TMPL, AddressOf OnMenuItemClick))
        End Select
    End Sub

    ''' <summary>Handle element's Context Menu Item Click Event</summary>
    Private Sub OnMenuItemClick(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Dim mi As MenuItem = CType(sender, MenuItem)
        Dim sEditor, sXSLTEditor, sItemXSLTEditor As String

        ' Dispatches on the caption text, so it depends on the ITEM_ constants matching the
        ' captions used in UpdateContextMenu.
        Select Case mi.Text
            Case ITEM_EDIT_XML_SRC, ITEM_EDIT_HTML_SRC, ITEM_EDIT_WEBCONTROL_SRC
                If Me.SourceFile = String.Empty Then
                    MsgBox("SourceFile property is not set", MsgBoxStyle.Exclamation)
                    Exit Sub
                End If
                ' The editor comes from application settings: DEFAULT_XML_EDITOR,
                ' DEFAULT_HTML_EDITOR or DEFAULT_WEBCONTROL_EDITOR.
                If mi.Text = ITEM_EDIT_XML_SRC Then
                    sEditor = System.Configuration.ConfigurationSettings.AppSettings.Item("DEFAULT_XML_EDITOR")
                ElseIf mi.Text = ITEM_EDIT_HTML_SRC Then
                    sEditor = System.Configuration.ConfigurationSettings.AppSettings.Item("DEFAULT_HTML_EDITOR")
                ElseIf mi.Text = ITEM_EDIT_WEBCONTROL_SRC Then
                    sEditor = System.Configuration.ConfigurationSettings.AppSettings.Item("DEFAULT_WEBCONTROL_EDITOR")
                End If
                ' The absolute path is wrapped in double quotes so that paths containing spaces
                ' reach the editor as one argument.
                System.Diagnostics.Process.Start(sEditor, """" & MyStore.MyProject.ConvertPath2Absolute(Me.SourceFile) & """")

            ' The document template and the list template both open TemplateFile with the XSLT
            ' editor.
            Case ITEM_EDIT_TMPL, ITEM_EDIT_LIST_TMPL
                If Me.TemplateFile = String.Empty Then
                    MsgBox("TemplateFile property is not set", MsgBoxStyle.Exclamation)
                    Exit Sub
                End If
                sXSLTEditor = System.Configuration.ConfigurationSettings.AppSettings.Item("DEFAULT_XSLT_EDITOR")
                System.Diagnostics.Process.Start(sXSLTEditor, """" & MyStore.MyProject.ConvertPath2Absolute(Me.TemplateFile) & """")

            Case ITEM_EDIT_ITEM_TMPL
                If Me.ItemTemplateFile = String.Empty Then
                    MsgBox("ItemTemplate property is not set", MsgBoxStyle.Exclamation)
                    Exit Sub
                End If
                sItemXSLTEditor = System.Configuration.ConfigurationSettings.AppSettings.Item("DEFAULT_XSLT_EDITOR")
                System.Diagnostics.Process.Start(sItemXSLTEditor, """" & MyStore.MyProject.ConvertPath2Absolute(Me.ItemTemplateFile) & """")
        End Select
        ' Reached only when an editor was launched, because each empty path check leaves the sub
        ' first.
        MyStore.MyProject.IsDirty = True
    End Sub

#End Region

End Class

''' <summary>
''' The root container for Book nodes; its constructor registers Book as the only child type it
''' accepts.
''' </summary>
Public Class BooksCollection
    Inherits BaseElement

    Public Const TAG_NAME As String = "books"
    ''' <summary>
    ''' Passed as the upper value to AcceptListItem for Book children.
    ''' </summary>
    Public Const MAX_BOOKS As Integer = 1024

    ''' <summary>Class constructor initializes image index, edit menu flag and TagName</summary>
    Sub New()
        TagName = TAG_NAME
        ImageIndex = 1
        SelectedImageIndex = 2
        Text = "Web Books Collection"
        IsEditMenuNeeded = True
        'Initialize acceptable child types
        MyAcceptList.Add(New AcceptListItem(GetType(Book), 1, MAX_BOOKS))
    End Sub

    ''' <summary>Cannot delete BooksCollection node, overrides DeleteFromTree</summary>
    Public Overrides Sub DeleteFromTree()
        ' The base deletion is never called, so the node stays in the tree.
        MsgBox("This item is required and cannot be deleted.")
    End Sub

End Class
