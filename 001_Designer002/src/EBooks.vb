' Defines the designer's tree elements: a top-level Store, table-of-contents items, and a panel
' setup folder that holds a panel collection and a default layout. Each element is a BaseElement
' node, and its constructor sets its tree icons, its XML tag name and an accept list of child
' types with count bounds. State is saved and restored by SaveAttributes and LoadAttributes, plus
' SaveInnerText and LoadInnerText for Store. Each of these calls the base first and uses the same
' attribute names in both directions. A TOCItem ties navigation to its Doc child: adding one
' creates a NAV command that targets it, deleting it clears the command, and Validate rejects an
' item left without a command. Image paths on a TOCItem are resolved through MyStore.MyProject,
' and Store sets itself as its own MyStore.
Option Strict On
Imports System.Web
Imports SharedLib
Imports System.Drawing.Design
Imports System.ComponentModel

Public Class TOCItem
    Inherits BaseElement
    Implements IObjectWithName

    Public Const TAG_NAME As String = "tocItem"
    ''' <summary>
    ''' Tree icon indexes used while no image file is set; UpdateImageList returns to these when a
    ''' path is cleared.
    ''' </summary>
    Private Const DEFAULT_IMAGE_INDEX As Integer = 16
    Private Const SELECTED_IMAGE_INDEX As Integer = 5

    Private _uid As String

    Private _commandName As String
    Private _commandTarget As String
    Private _commandParams As String
    Private _defaultImage As String
    Private _selectedImage As String
    Private _visible As Boolean = True

    <Description("Name of a command to run when this item is clicked. " & _
    "When a book is added to TOC item, a NAV command is created automatically. " & _
    "Command name examples: NAV, HIDE_PANEL, SHOW_PANEL"), _
    Category("Properties"), Browsable(True)>
    Public Property CommandName() As String
        Get
            Return _commandName
        End Get
        Set(ByVal Value As String)
            _commandName = Value
        End Set
    End Property

    <Description("Command target, for TOC item it's normally the UID of the " & _
    "child book in the following format bk(x):dc(y):em(z) where x is the " & _
    "Book UID, y is the Document UID and z is the element UID (if applicable)"), _
    Category("Properties"), Browsable(True)>
    Public Property CommandTarget() As String
        Get
            Return _commandTarget
        End Get
        Set(ByVal Value As String)
            _commandTarget = Value
        End Set
    End Property

    <Browsable(True), Category("Properties"), Description("Optional Command Parameters")>
    Public Property CommandParams() As String
        Get
            Return _commandParams
        End Get
        Set(ByVal Value As String)
            _commandParams = Value
        End Set
    End Property

    <Description("Image to display when the item is not selected"), _
    Browsable(True), Editor(GetType(UITE_ProjectImageFile), GetType(UITypeEditor)), _
    Category("Properties")>
    Public Property DefaultImage() As String
        Get
            Return _defaultImage
        End Get
        Set(ByVal Value As String)
            _defaultImage = Value
            ' Registering the file straight away keeps the tree icon in step with the property; an
            ' empty value restores DEFAULT_IMAGE_INDEX.
            UpdateImageList(True, Value)
        End Set
    End Property

    <Category("Properties"), _
    Editor(GetType(UITE_ProjectImageFile), GetType(UITypeEditor)), _
    Browsable(True), Description("Image to display when this item is selected")>
    Public Property SelectedImage() As String
        Get
            Return _selectedImage
        End Get
        Set(ByVal Value As String)
            _selectedImage = Value
            ' Same as DefaultImage but for the selected icon; an empty value restores
            ' SELECTED_IMAGE_INDEX.
            UpdateImageList(False, Value)
        End Set
    End Property

    <Description("Set to False for this item to be hidden from the menu"), _
    Category("Properties"), _
    Browsable(True)>
    Public Property Visible() As Boolean
        Get
            Return _visible
        End Get
        Set(ByVal Value As Boolean)
            _visible = Value
        End Set
    End Property

    Public Sub New()
        MyBase.New()
        ImageIndex = DEFAULT_IMAGE_INDEX
        SelectedImageIndex = SELECTED_IMAGE_INDEX
        TagName = TAG_NAME

        Text = "TOC Item"

        IsEditMenuNeeded = True

        ' Doc is registered with bounds 0 and 1, and nested TOCItem with 0 and Integer.MaxValue;
        ' AddNode and OnDeleteChild react to exactly these two child types.
        MyAcceptList.Add(New AcceptListItem(GetType(Doc), 0, 1))
        MyAcceptList.Add(New AcceptListItem(GetType(TOCItem), 0, Integer.MaxValue))
    End Sub

    ''' <summary>
    ''' Appends this item's attributes to the base output, and LoadAttributes must read the same
    ''' names back. Visible is written in lower case, so True is saved as "true".
    ''' </summary>
    Friend Overrides Function SaveAttributes() As String
        Dim sResult As String = MyBase.SaveAttributes

        sResult = sResult & SharedLib.UtilityFunctions.SaveAttribute("cmdName", _commandName)
        sResult = sResult & SharedLib.UtilityFunctions.SaveAttribute(
            "cmdTarget", _commandTarget)
        sResult = sResult & SharedLib.UtilityFunctions.SaveAttribute("cmdParams", _commandParams)
        sResult = sResult & SharedLib.UtilityFunctions.SaveAttribute("defaultImage", _defaultImage)
        sResult = sResult & SharedLib.UtilityFunctions.SaveAttribute("selectedImage", _selectedImage)

        sResult = sResult & SharedLib.UtilityFunctions.SaveAttribute("visible", _visible.ToString.ToLower)

        Return sResult
    End Function

    Friend Overrides Sub LoadAttributes(ByVal xn As Xml.XmlNode)
        MyBase.LoadAttributes(xn)

        ' Every attribute read here must exist on the node: a missing name makes the Attributes
        ' indexer return Nothing, and reading .Value then throws.
        _commandName = xn.Attributes("cmdName").Value
        _commandTarget = xn.Attributes("cmdTarget").Value
        _commandParams = xn.Attributes("cmdParams").Value
        _defaultImage = xn.Attributes("defaultImage").Value
        _selectedImage = xn.Attributes("selectedImage").Value
        ' The fields above are set directly, which skips the property setters, so the icons are
        ' updated explicitly here; an empty path restores the constant index.
        Me.UpdateImageList(True, _defaultImage)
        Me.UpdateImageList(False, _selectedImage)

        ' CBool accepts the "true" or "false" text that SaveAttributes writes.
        _visible = CBool(xn.Attributes("visible").Value)
    End Sub

    ''' <summary>
    ''' The item adapts only when the base accepts the node. A Doc child turns the item into a NAV
    ''' link to it, and a nested TOCItem copies the parent's images. When the base refuses the node,
    ''' False is returned and nothing here changes.
    ''' </summary>
    Public Overrides Function AddNode(ByVal seNode As BaseElement) As Boolean
        If MyBase.AddNode(seNode) Then
            If TypeOf seNode Is Doc Then
                Me.CommandName = "NAV"
                Me.CommandParams = ""
                'if this is a document - set the command target to be the document link
                Me.CommandTarget = String.Format("dc({0})", CType(seNode, Doc).UID)
                ' The document takes this item's text in lower case as its name, so "Getting
                ' Started" gives "getting started". For a Doc with UID 7, the target set above is
                ' "dc(7)", which is only the dc part of the format described on CommandTarget.
                CType(seNode, IObjectWithName).Name = Name.ToLower
            ElseIf TypeOf seNode Is TOCItem Then
                'this is a folder - a nested TOCItem
                'the new node inherits the images from the parent node
                CType(seNode, TOCItem).DefaultImage = DefaultImage
                ' Assigning through the properties rather than the fields runs the child's
                ' UpdateImageList, so the child's icons match the parent's.
                CType(seNode, TOCItem).SelectedImage = SelectedImage
            End If
        Else
            Return False
        End If
        Return True
    End Function

    ''' <summary>
    ''' Once the Doc is removed the item has no command, so Validate reports "Command name not
    ''' specified" until a command is set again. Removing a nested TOCItem changes nothing here.
    ''' </summary>
    Public Overrides Sub OnDeleteChild(ByVal childToDelete As BaseElement)
        'reset the command target if the document was removed
        If TypeOf childToDelete Is Doc Then
            Me.CommandName = ""
            Me.CommandParams = ""
            Me.CommandTarget = ""
        End If
    End Sub

    ''' <summary>
    ''' The name is the tree node's Text, which is why AddNode hands the lowercased Text to a new
    ''' Doc child.
    ''' </summary>
    Public Property Name() As String Implements IObjectWithName.Name
        Get
            Return Text
        End Get
        Set(ByVal Value As String)
            Text = Value
        End Set
    End Property

    ''' <summary>
    ''' The cloned command is rebuilt from the clone's first Doc child, as AddNode sets it, so it
    ''' follows that child's UID rather than the source item's target, and a cut item (whose
    ''' command its Doc cleared) is pasted whole.
    ''' </summary>
    Public Overrides Function Clone() As Object
        Dim oResult As Object
        oResult = MyBase.Clone
        With CType(oResult, TOCItem)
            'find the document if any - update the command target
            For Each bn As TreeNode In .Nodes
                If TypeOf bn Is Doc Then
                    .CommandName = "NAV"
                    .CommandTarget = String.Format("dc({0})", CType(bn, Doc).UID)
                    Exit For
                End If
            Next
        End With
        Return oResult
    End Function

    ''' <summary>
    ''' This item is checked before the base. An empty command name, or NAV with an empty target,
    ''' selects this node, shows a message and returns False. VB's = treats Nothing as equal to
    ''' String.Empty, so a command that was never set also fails. Commands other than NAV need no
    ''' target, and NAV with "dc(3)" goes on to MyBase.Validate.
    ''' </summary>
    Public Overrides Function Validate() As Boolean
        If Me.CommandName = String.Empty Then
            TreeView.SelectedNode = Me
            MsgBox("Command name not specified")
            Return False
        ElseIf Me.CommandName = "NAV" And Me.CommandTarget = String.Empty Then
            TreeView.SelectedNode = Me
            MsgBox("Command target not specified")
            Return False
        End If
        Return MyBase.Validate
    End Function

    ''' <summary>
    ''' Maps an image path to a tree icon index: bDefault picks ImageIndex, otherwise
    ''' SelectedImageIndex. Nothing or "" restores the matching constant. A non-empty path is made
    ''' absolute and added to the project's image list, and a negative index leaves the current icon
    ''' as it was.
    ''' </summary>
    Private Sub UpdateImageList(ByVal bDefault As Boolean, ByVal sFile As String)
        If sFile = String.Empty Then
            If bDefault Then
                ImageIndex = DEFAULT_IMAGE_INDEX
            Else
                SelectedImageIndex = SELECTED_IMAGE_INDEX
            End If
        Else
            ' MyStore.MyProject must be set whenever a non-empty path arrives, including during
            ' LoadAttributes.
            Dim nIndex As Integer = MyStore.MyProject.AddImageFile(MyStore.MyProject.ConvertPath2Absolute(sFile))
            If nIndex >= 0 Then
                If bDefault Then
                    ImageIndex = nIndex
                Else
                    SelectedImageIndex = nIndex
                End If
            End If
            ' Redrawing shows the new icon; an item that is not yet in a tree skips the refresh.
            If Me.TreeView IsNot Nothing Then
                Me.TreeView.Refresh()
            End If
        End If
    End Sub
End Class

''' <summary>
''' Top element whose accept list takes a BooksCollection and a PanelsSetupFolder. It carries
''' site-wide settings saved as attributes and search entries saved as inner XML.
''' </summary>
Public Class Store
    Inherits BaseElement
    Implements IObjectWithName

    Public Event BaseElementChanged()

    Public Const TAG_NAME As String = "store"

#Region "Properties"
    Private _myProject As WebProject
    Friend Property MyProject() As WebProject
        Get
            Return _myProject
        End Get
        Set(ByVal Value As WebProject)
            _myProject = Value
        End Set
    End Property

    Public Property Name() As String Implements IObjectWithName.Name
        Get
            Return Text
        End Get
        Set(ByVal Value As String)
            Text = Value
        End Set
    End Property

    Private _smtpServerID As String
    <Description("Server to use for sending error reports and request from the website (optional)."), _
    Browsable(True), Category("Properties")>
    Public Property SMTPServerID() As String
        Get
            Return _smtpServerID
        End Get
        Set(ByVal Value As String)
            _smtpServerID = Value
        End Set
    End Property

    Private _supportEmail As String
    <Browsable(True), Description("Email address of web support. Used for error " & _
    "mail messages sent by the engine (optional)."), Category("Properties")>
    Public Property SupportEmail() As String
        Get
            Return _supportEmail
        End Get
        Set(ByVal Value As String)
            _supportEmail = Value
        End Set
    End Property

    Private _salesEmail As String
    <Category("Properties"), Description("Email address of your web sales. Used " & _
    "for requests and on-line ordering (optional)."), Browsable(True)>
    Public Property SalesEmail() As String
        Get
            Return _salesEmail
        End Get
        Set(ByVal Value As String)
            _salesEmail = Value
        End Set
    End Property

    ''' <summary>
    ''' Created up front so that SaveInnerText's Count and LoadInnerText's Add work on a new store;
    ''' assigning Nothing through the setter would make those calls fail.
    ''' </summary>
    Private _searchSetup As SearchSetupCollection = New SearchSetupCollection
    <Browsable(True), Editor(GetType(UITE_CollectionEditor), GetType(UITypeEditor)), _
    Description("Setup search entries available in the search menu."), Category("Properties")>
    Public Property SearchSetup() As SearchSetupCollection
        Get
            Return _searchSetup
        End Get
        Set(ByVal Value As SearchSetupCollection)
            _searchSetup = Value
        End Set
    End Property

    Private _author As String
    <Category("Properties"), Description("Text to use for Author meta Tag."), _
    Browsable(True)>
    Public Property Author() As String
        Get
            Return _author
        End Get
        Set(ByVal Value As String)
            _author = Value
        End Set
    End Property

    Private _copyright As String
    <Category("Properties"), Description("Text to use for copyright info on " & _
    "every page."), Browsable(True)>
    Public Property Copyright() As String
        Get
            Return _copyright
        End Get
        Set(ByVal Value As String)
            _copyright = Value
        End Set
    End Property

    ''' <summary>
    ''' No property exposes this flag; it only round-trips through SaveAttributes and
    ''' LoadAttributes, so a loaded value is written back unchanged, and it is False by default.
    ''' </summary>
    Private _noLink As Boolean
#End Region

    Public Sub New()
        MyBase.New()
        ' The store is its own MyStore, so MyStore.MyProject, which TOCItem image handling uses,
        ' also resolves on the store itself.
        MyStore = Me

        ImageIndex = 1
        SelectedImageIndex = 2
        IsEditMenuNeeded = False
        TagName = TAG_NAME

        ' BooksCollection is registered with bounds 1 and 1, and PanelsSetupFolder with 0 and 1.
        MyAcceptList.AddRange(New AcceptListItem() {New AcceptListItem(GetType(BooksCollection), 1, 1), _
         New AcceptListItem(GetType(PanelsSetupFolder), 0, 1)})
    End Sub

    Friend Overrides Function SaveAttributes() As String
        Dim sResult As String = MyBase.SaveAttributes

        sResult = sResult & SharedLib.UtilityFunctions.SaveAttribute("smtpServerID", _smtpServerID)
        sResult = sResult & SharedLib.UtilityFunctions.SaveAttribute("supportEmail", _supportEmail)
        sResult = sResult & SharedLib.UtilityFunctions.SaveAttribute("salesEmail", _salesEmail)
        sResult = sResult & SharedLib.UtilityFunctions.SaveAttribute("author", _author)
        sResult = sResult & SharedLib.UtilityFunctions.SaveAttribute("copyright", HttpUtility.HtmlEncode(_copyright))
        ' Written in lower case so that CBool in LoadAttributes reads back "true" or "false".
        sResult = sResult & SharedLib.UtilityFunctions.SaveAttribute("noLink", _noLink.ToString.ToLower)

        Return sResult
    End Function

    Friend Overrides Sub LoadAttributes(ByVal xn As Xml.XmlNode)
        MyBase.LoadAttributes(xn)

        _smtpServerID = xn.Attributes("smtpServerID").Value
        _supportEmail = xn.Attributes("supportEmail").Value
        _salesEmail = xn.Attributes("salesEmail").Value

        _author = xn.Attributes("author").Value

        _copyright = HttpUtility.HtmlDecode(xn.Attributes("copyright").Value)
        _noLink = CBool(xn.Attributes("noLink").Value)
    End Sub

    ''' <summary>
    ''' Emits a search element with one self-closing searchItem per entry, carrying its UID, name
    ''' and expression, which is the layout LoadInnerText reads. With no entries sResult is never
    ''' assigned, and Nothing is returned.
    ''' </summary>
    Friend Overrides Function SaveInnerText() As String
        Dim sResult As String
        If SearchSetup.Count > 0 Then
            sResult = sResult & "<search>"
            'export search info
            Dim ssi As SearchSetupItem
            For Each ssi In SearchSetup
                sResult = sResult & "<searchItem"
                sResult = sResult & SharedLib.UtilityFunctions.SaveAttribute(ATTRIBUTE_UID, ssi.UID)
                sResult = sResult & SharedLib.UtilityFunctions.SaveAttribute(ATTRIBUTE_NAME, ssi.ItemName)
                sResult = sResult & SharedLib.UtilityFunctions.SaveAttribute("expression", ssi.SearchExpression)
                sResult = sResult & " />"
            Next
            sResult = sResult & "</search>"
        End If
        Return sResult
    End Function

    ''' <summary>
    ''' Looks for the search child of the inner-text node; when it is absent, SearchSetup is left as
    ''' it is.
    ''' </summary>
    Friend Overrides Sub LoadInnerText(ByVal xnIT As Xml.XmlNode)
        'search items
        Dim xnSI As Xml.XmlNode = xnIT.SelectSingleNode("search")
        If xnSI IsNot Nothing Then
            Dim xnSII As Xml.XmlNode
            For Each xnSII In xnSI.SelectNodes("searchItem")
                ' Each entry is appended to whatever SearchSetup already holds, and its UID
                ' attribute must be integer text for CInt to succeed.
                Me.SearchSetup.Add(New SearchSetupItem(CInt( _
                xnSII.Attributes(ATTRIBUTE_UID).Value), xnSII.Attributes(ATTRIBUTE_NAME).Value, _
                 xnSII.Attributes("expression").Value))
            Next
        End If
    End Sub
End Class

''' <summary>
''' Folder whose accept list registers PanelsCollection and PanelLayout, each with bounds 1 and 1.
''' </summary>
Public Class PanelsSetupFolder
    Inherits BaseElement

    Public Const TAG_NAME As String = "panelSetup"
    Public Sub New()
        MyBase.New()
        ImageIndex = 1
        SelectedImageIndex = 2
        TagName = TAG_NAME
        Text = "Panel Setup"
        IsEditMenuNeeded = True

        MyAcceptList.Add(New AcceptListItem(GetType(PanelsCollection), 1, 1))
        MyAcceptList.Add(New AcceptListItem(GetType(PanelLayout), 1, 1))
    End Sub

    ''' <summary>
    ''' Returns the first PanelLayout among the direct children, or Nothing when there is none. The
    ''' loop variable's type casts every child to BaseElement, so any other node type would throw.
    ''' </summary>
    Public Function GetDefaultLayout() As PanelLayout
        For Each be As BaseElement In Nodes
            If TypeOf be Is PanelLayout Then
                Return CType(be, PanelLayout)
            End If
        Next
        Return Nothing
    End Function

End Class

Public Class PanelsCollection
    Inherits BaseElement

    Public Const TAG_NAME As String = "panels"
    ''' <summary>
    ''' Upper bound passed to the accept list for Panel children, with 1 as the lower bound.
    ''' </summary>
    Public Const MAX_PANELS As Integer = 256

    Public Sub New()
        MyBase.New()
        ImageIndex = 1
        SelectedImageIndex = 2
        IsEditMenuNeeded = True
        Text = "Panels Collection"
        TagName = TAG_NAME

        MyAcceptList.Add(New AcceptListItem(GetType(Panel), 1, MAX_PANELS))
    End Sub

    ''' <summary>
    ''' Replaces removal without calling the base, so the node stays in the tree and the user only
    ''' sees the message.
    ''' </summary>
    Public Overrides Sub DeleteFromTree()
        MsgBox("This item is required and cannot be deleted.")
    End Sub
End Class

''' <summary>
''' Colors, sizes and image file paths for panels, saved as attributes, with colors stored as HTML
''' color text.
''' </summary>
Public Class PanelLayout
    Inherits BaseElement
    Implements IObjectWithName

    Public Const TAG_NAME As String = "panelLayout"

    Private _borderWidth As Integer
    <Category("Properties"), Description("Panel Border Width"), Browsable(True)>
    Public Property BorderWidth() As Integer
        Get
            Return _borderWidth
        End Get
        Set(ByVal Value As Integer)
            _borderWidth = Value
        End Set
    End Property

    Private _backgroundColor As System.Drawing.Color
    <Browsable(True), Description("Panel Background Color"), Category("Properties")>
    Public Property BackgroundColor() As System.Drawing.Color
        Get
            Return _backgroundColor
        End Get
        Set(ByVal Value As System.Drawing.Color)
            _backgroundColor = Value
        End Set
    End Property

    Private _borderColor As System.Drawing.Color
    <Browsable(True), Description("Panel Border Color"), Category("Properties")>
    Public Property BorderColor() As System.Drawing.Color
        Get
            Return _borderColor
        End Get
        Set(ByVal Value As System.Drawing.Color)
            _borderColor = Value
        End Set
    End Property

    Private _titleBackgroundColor As System.Drawing.Color
    <Description("Panel Title Background Color"), Browsable(True), Category("Properties")>
    Public Property TitleBackgroundColor() As System.Drawing.Color
        Get
            Return _titleBackgroundColor
        End Get
        Set(ByVal Value As System.Drawing.Color)
            _titleBackgroundColor = Value
        End Set
    End Property

    Private _titleForeColor As System.Drawing.Color
    <Browsable(True), Description("Panel Title Fore Color"), Category("Properties")>
    Public Property TitleForeColor() As System.Drawing.Color
        Get
            Return _titleForeColor
        End Get
        Set(ByVal Value As System.Drawing.Color)
            _titleForeColor = Value
        End Set
    End Property

    Private _selectedForeColor As System.Drawing.Color
    <Description("Selected Panel Fore Color"), Category("Properties"), Browsable(True)>
    Public Property SelectedForeColor() As System.Drawing.Color
        Get
            Return _selectedForeColor
        End Get
        Set(ByVal Value As System.Drawing.Color)
            _selectedForeColor = Value
        End Set
    End Property

    Private _titleHeight As Integer
    ''' <summary>
    ''' Saved and loaded under the attribute name "titleHeight", which differs from this property's
    ''' name.
    ''' </summary>
    <Browsable(True), Description("Selected Panel Title Height"), Category("Properties")>
    Public Property TitleHeigh() As Integer
        Get
            Return _titleHeight
        End Get
        Set(ByVal Value As Integer)
            _titleHeight = Value
        End Set
    End Property

    Private _panelBackgroundImageFile As String
    <Browsable(True), Editor(GetType(UITE_ProjectImageFile), GetType(UITypeEditor)), _
    Description("Panel Background Image File"), Category("Properties")>
    Public Property PanelBackgroundImageFile() As String
        Get
            Return _panelBackgroundImageFile
        End Get
        Set(ByVal Value As String)
            _panelBackgroundImageFile = Value
        End Set
    End Property

    Private _titleBackgroundImageFile As String
    <Description("Title Background Image File"), Category("Properties"), _
    Editor(GetType(UITE_ProjectImageFile), GetType(UITypeEditor)), _
    Browsable(True)>
    Public Property TitleBackgroundImageFile() As String
        Get
            Return _titleBackgroundImageFile
        End Get
        Set(ByVal Value As String)
            _titleBackgroundImageFile = Value
        End Set
    End Property

    ''' <summary>
    ''' Unlike the other elements here, the constructor adds no accept list entries.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        ImageIndex = 14
        SelectedImageIndex = 15
        TagName = TAG_NAME
        Text = "Default Panel Layout"
        IsEditMenuNeeded = True
    End Sub

    Public Property Name() As String Implements IObjectWithName.Name
        Get
            Return Text
        End Get
        Set(ByVal Value As String)
            Text = Value
        End Set
    End Property

    ''' <summary>
    ''' ColorTranslator.ToHtml writes a known color by its name, such as "Red" for Color.Red, and
    ''' other colors as #RRGGBB without alpha. Color.Empty becomes an empty string.
    ''' </summary>
    Friend Overrides Function SaveAttributes() As String
        Dim sResult As String = MyBase.SaveAttributes

        sResult = sResult & SharedLib.UtilityFunctions.SaveAttribute("borderWidth", _borderWidth.ToString)
        sResult = sResult & SharedLib.UtilityFunctions.SaveAttribute(
            "backgroundColor", System.Drawing.ColorTranslator.ToHtml(_backgroundColor))
        sResult = sResult & SharedLib.UtilityFunctions.SaveAttribute(
            "borderColor", System.Drawing.ColorTranslator.ToHtml(_borderColor))
        sResult = sResult & SharedLib.UtilityFunctions.SaveAttribute(
            "titleBackgroundColor", System.Drawing.ColorTranslator.ToHtml(_titleBackgroundColor))

        sResult = sResult & SharedLib.UtilityFunctions.SaveAttribute(
            "titleForeColor", System.Drawing.ColorTranslator.ToHtml(_titleForeColor))
        sResult = sResult & SharedLib.UtilityFunctions.SaveAttribute(
            "selectedForeColor", System.Drawing.ColorTranslator.ToHtml(_selectedForeColor))

        sResult = sResult & SharedLib.UtilityFunctions.SaveAttribute("titleHeight", _titleHeight.ToString)
        sResult = sResult & SharedLib.UtilityFunctions.SaveAttribute(
            "titleBackgroundImageFile", _titleBackgroundImageFile)
        sResult = sResult & SharedLib.UtilityFunctions.SaveAttribute(
            "panelBackgroundImageFile", _panelBackgroundImageFile)

        Return sResult
    End Function

    Friend Overrides Sub LoadAttributes(ByVal xn As Xml.XmlNode)
        MyBase.LoadAttributes(xn)

        ' CInt needs the numeric text that ToString produced in SaveAttributes, and FromHtml turns
        ' an empty string back into Color.Empty.
        _borderWidth = CInt(xn.Attributes("borderWidth").Value)
        _backgroundColor = System.Drawing.ColorTranslator.FromHtml(xn.Attributes("backgroundColor").Value)
        _borderColor = System.Drawing.ColorTranslator.FromHtml(xn.Attributes("borderColor").Value)
        _titleBackgroundColor = System.Drawing.ColorTranslator.FromHtml(xn.Attributes("titleBackgroundColor").Value)
        _titleForeColor = System.Drawing.ColorTranslator.FromHtml(xn.Attributes("titleForeColor").Value)
        _selectedForeColor = System.Drawing.ColorTranslator.FromHtml(xn.Attributes("selectedForeColor").Value)
        _titleHeight = CInt(xn.Attributes("titleHeight").Value)
        ' Image paths are stored as read; unlike TOCItem, nothing here registers them with the
        ' project's image list.
        _titleBackgroundImageFile = xn.Attributes("titleBackgroundImageFile").Value
        _panelBackgroundImageFile = xn.Attributes("panelBackgroundImageFile").Value
    End Sub
End Class
