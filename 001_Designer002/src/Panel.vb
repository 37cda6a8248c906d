' Defines Panel, a tree element describing one page panel: its type (the node label), its row and
' column location, its size as web Units, an icon, its docking and visibility flags and a list of
' named options. Location's setter rewrites any input into a digit:digit form, while loading
' assigns the stored text directly. AddNode lets a panel take one PanelLayout child, copied from
' the default layout of the enclosing PanelsSetupFolder when one exists. Scalar settings go to XML
' attributes, and options go to inner option elements whose values are HtmlEncoded on save and
' decoded on load.
Imports System.Xml
Imports System.Web.UI.WebControls
Imports System.Xml.Schema
Imports System.IO
Imports System.Web
Imports System.Drawing.Design
Imports System.Windows.Forms
Imports System.ComponentModel
''' <summary>
''' Unlike Doc, Name is its own field, and the node label holds the panel type.
''' </summary>
Public Class Panel
    Inherits BaseElement
    Implements IObjectWithUID
    Implements IObjectWithName

    Public Const TAG_NAME As String = "panel"
    Private _uid As String
    Private _name As String
    Private _location, _iconFile As String
    Private _isDockable, _isTitleBarNeeded, _isMinimizedOnStartup, _isAutohide As Boolean
    ''' <summary>
    ''' Saved with Unit.ToString and read back with Unit.Parse, so a value such as "200px"
    ''' round-trips.
    ''' </summary>
    Private _width, _height As Unit
    ''' <summary>
    ''' Created on first read of Options, so callers always get a collection.
    ''' </summary>
    Private _options As PanelOptionsCollection

#Region " Exposed Properties "
    Public Property UID() As String Implements IObjectWithUID.UID
        Get
            Return _uid
        End Get
        Set(ByVal Value As String)
            _uid = Value
        End Set
    End Property

    Public Property Name() As String Implements IObjectWithName.Name
        Get
            Return _name
        End Get
        Set(ByVal Value As String)
            _name = Value
        End Set
    End Property


    <Category("Properties"), Browsable(True), Description("Built-in or plugged-in object type to use for this panel")> _
    Public Property PanelType() As String
        Get
            ' The panel type and the tree label are the same value, so setting one changes the
            ' other.
            Return Me.Text
        End Get
        Set(ByVal Value As String)
            Me.Text = Value
        End Set
    End Property

    <Category("Properties"), Browsable(True), Description("Panel location in the format X:Y where X is the row number (max=9) and the Y is the column number (max=0)"), Editor(GetType(UITE_LocationEditor), GetType(UITypeEditor))> _
    Public Property Location() As String
        Get
            Return _location
        End Get
        Set(ByVal Value As String)
            ' Input without exactly one colon, such as "5" or "1:2:3", is replaced by "0:0" before
            ' the parts are checked.
            Dim sa() As String = Value.Split(":"c)
            If sa.Length <> 2 Then
                sa = "0:0".Split(":"c)
            End If
            Dim sRow As String = sa(0).Trim
            ' Each part must be a single character from 0 to 9 after trimming; otherwise it
            ' becomes "0", so "12:4" gives "0:4" and " 3 : x" gives "3:0".
            If sRow.Length <> 1 Then sRow = "0" _
            Else If sRow.Chars(0) < "0"c Or sRow.Chars(0) > "9"c Then sRow = "0"
            Dim sColumn As String = sa(1).Trim
            If sColumn.Length <> 1 Then sColumn = "0" _
            Else If sColumn.Chars(0) < "0"c Or sColumn.Chars(0) > "9"c Then sColumn = "0"
            ' The stored value is therefore always digit:digit, for example "3:7".
            _location = sRow + ":" + sColumn
        End Set
    End Property

    <Category("Properties"), Browsable(True), Description("Can this panel be docked?")> _
    Public Property IsDockable() As Boolean
        Get
            Return _isDockable
        End Get
        Set(ByVal Value As Boolean)
            _isDockable = Value
        End Set
    End Property

    <Category("Properties"), Browsable(True), Description("Does this panel need a title?")> _
    Public Property isTitleBarNeeded() As Boolean
        Get
            Return _isTitleBarNeeded
        End Get
        Set(ByVal Value As Boolean)
            _isTitleBarNeeded = Value
        End Set
    End Property

    <Category("Properties"), Browsable(True), Description("Does this panel autohide between postbacks?")> _
    Public Property IsAutohide() As Boolean
        Get
            Return _isAutohide
        End Get
        Set(ByVal Value As Boolean)
            _isAutohide = Value
        End Set
    End Property

    <Category("Properties"), Browsable(True), Description("Show the panel minimized when the document is first shown?")> _
    Public Property IsMinimizedOnStartup() As Boolean
        Get
            Return _isMinimizedOnStartup
        End Get
        Set(ByVal Value As Boolean)
            _isMinimizedOnStartup = Value
        End Set
    End Property

    <Category("Properties"), Browsable(True), Description("Panel Width")> _
    Public Property Width() As Unit
        Get
            Return _width
        End Get
        Set(ByVal Value As Unit)
            _width = Value
        End Set
    End Property

    <Category("Properties"), Browsable(True), Description("Panel Height")> _
    Public Property Height() As Unit
        Get
            Return _height
        End Get
        Set(ByVal Value As Unit)
            _height = Value
        End Set
    End Property

    <Category("Properties"), Browsable(True), Description("Image file to use as an icon for this panel"), Editor(GetType(UITE_ProjectImageFile), GetType(UITypeEditor))> _
    Public Property IconFile() As String
        Get
            Return _iconFile
        End Get
        Set(ByVal Value As String)
            _iconFile = Value
        End Set
    End Property

    <Category("Properties"), Browsable(True), Description("Custom panel options, example:  maxWidth for Content panel; sourceFile, templateFile for Transformer panel, etc."), Editor(GetType(UITE_CollectionEditor), GetType(UITypeEditor))> _
    Public Property Options() As PanelOptionsCollection
        Get
            If _options Is Nothing Then _options = New PanelOptionsCollection
            Return _options
        End Get
        Set(ByVal Value As PanelOptionsCollection)
            _options = Value
        End Set
    End Property
#End Region

#Region " Constructor Code "
    ''' <summary>Class constructor initializes the icon list, edit menu flag and tag name</summary>
    Sub New()
        Me.ImageIndex = 12
        Me.SelectedImageIndex = 13
        Me.IsEditMenuNeeded = True
        Me.Text = "Web Panel"
        ' The tag name is set from the shared constant that marks panel elements.
        Me.TagName = Panel.TAG_NAME

        'Initialize acceptable child types
        Me.MyAcceptList.Add(New AcceptListItem(GetType(PanelLayout), 0, 1))
    End Sub
#End Region

#Region " Code to duplicate default panels into the project "
    ''' <summary>
    ''' Overrides the AddNode function: duplicate node from default panel layouts 
    ''' collection in the Panels Setup folder (or use default layout added by the developer)
    ''' </summary>
    Public Overrides Function AddNode(ByVal seNode As BaseElement) As Boolean
        ' Only PanelLayout nodes go through the base AddNode; any other node type is not added,
        ' and the method still returns True.
        If TypeOf seNode Is PanelLayout Then
            ' The cast requires the panel's grandparent to be a PanelsSetupFolder; any other
            ' parent chain makes it throw.
            Dim pl As PanelLayout = CType(Parent.Parent, PanelsSetupFolder).GetDefaultLayout
            If Not pl Is Nothing Then
                ' When a default layout exists, a clone of it replaces the node that was passed
                ' in, so the caller's own node is not added.
                seNode = CType(pl.Clone, PanelLayout)
            End If
            If MyBase.AddNode(seNode) Then
                ' Only a layout the base accepted is renamed, so a rejected add leaves the label
                ' unchanged and returns False.
                seNode.Text = "Customized Panel Layout"
                Return True
            Else
                Return False
            End If
        End If
        Return True
    End Function
#End Region

#Region " Save/Load Code "
    ''' <summary>Save element's attributes to file</summary>
    ''' <returns>XML String containing node's attributes</returns>
    Friend Overrides Function SaveAttributes() As String
        ' The base class's attributes come first, then the panel's own attributes.
        Dim sXml As String = MyBase.SaveAttributes
        ' The type is saved from the node label, and LoadAttributes restores it through PanelType.
        sXml += SharedLib.UtilityFunctions.SaveAttribute("type", Me.PanelType)
        sXml += SharedLib.UtilityFunctions.SaveAttribute("location", _location)
        sXml += SharedLib.UtilityFunctions.SaveAttribute("width", _width.ToString)
        sXml += SharedLib.UtilityFunctions.SaveAttribute("height", _height.ToString)
        sXml += SharedLib.UtilityFunctions.SaveAttribute("iconFile", _iconFile)
        ' Booleans are written in lower case and read back in LoadAttributes with CBool.
        sXml += SharedLib.UtilityFunctions.SaveAttribute("isDockable", _isDockable.ToString.ToLower)
        sXml += SharedLib.UtilityFunctions.SaveAttribute("isAutohide", _isAutohide.ToString.ToLower)
        sXml += SharedLib.UtilityFunctions.SaveAttribute("isTitleBarNeeded", _isTitleBarNeeded.ToString.ToLower)
        sXml += SharedLib.UtilityFunctions.SaveAttribute("isMinimizedOnStartup", _isMinimizedOnStartup.ToString.ToLower)
        Return sXml
    End Function

    ''' <summary>Load element's attribures</summary>
    ''' <param name="xn">XmlNode where attributes reside</param>
    Friend Overrides Sub LoadAttributes(ByVal xn As XmlNode)
        ' Every attribute read below is required; a missing one makes the lookup return Nothing
        ' and the .Value access throws.
        MyBase.LoadAttributes(xn)
        Me.PanelType = xn.Attributes("type").Value
        ' Assigned to the field directly, so the Location setter's digit:digit check does not
        ' apply to loaded values.
        _location = xn.Attributes("location").Value
        ' Unit.Parse throws if the stored text is not a valid unit.
        _width = Unit.Parse(xn.Attributes("width").Value)
        _height = Unit.Parse(xn.Attributes("height").Value)
        _iconFile = xn.Attributes("iconFile").Value
        _isDockable = CBool(xn.Attributes("isDockable").Value)
        _isAutohide = CBool(xn.Attributes("isAutohide").Value)
        _isTitleBarNeeded = CBool(xn.Attributes("isTitleBarNeeded").Value)
        _isMinimizedOnStartup = CBool(xn.Attributes("isMinimizedOnStartup").Value)
    End Sub

    ''' <summary>Let elments save inner text.  Example: document can save source file(s) here </summary>
    ''' <returns>Innner text (XML String) to be saved</returns>
    ''' <remarks>Panel will save its options as inner text</remarks>
    Friend Overrides Function SaveInnerText() As String
        Dim innerText As String
        ' Reading Options creates the collection if it is missing, so the count check is always
        ' safe to make.
        If Me.Options.Count > 0 Then
            innerText += "<options>"
            Dim po As PanelOption
            For Each po In Me.Options
                ' Values are HtmlEncoded here and decoded in LoadInnerText, so both sides must
                ' change together. For example, "a<b" is stored as "a&lt;b".
                innerText += "<option" + SharedLib.UtilityFunctions.SaveAttribute(ATTRIBUTE_NAME, po.Name) + _
                SharedLib.UtilityFunctions.SaveAttribute("value", System.Web.HttpUtility.HtmlEncode(po.Value)) + " />"
            Next
            innerText += "</options>"
        End If
        ' A panel with no options writes nothing inside its element, and the returned string is
        ' Nothing.
        Return innerText
    End Function

    ''' <summary>Let elments load inner text.  Example: document can load source file(s) here </summary>
    ''' <param name="xnPanel">XmlNode to load inner text from</param>
    ''' <remarks>Panel will load its options</remarks>
    Friend Overrides Sub LoadInnerText(ByVal xnPanel As System.Xml.XmlNode)
        ' A panel saved without options has no options element and loads with an empty collection.
        Dim xnOption As XmlNode, xnOptions As XmlNode = xnPanel.SelectSingleNode("options")
        If Not xnOptions Is Nothing Then
            For Each xnOption In xnOptions.SelectNodes("option")
                ' Options are appended to the existing collection, and each value is decoded to
                ' undo the HtmlEncode done in SaveInnerText.
                Me.Options.Add(New PanelOption(xnOption.Attributes(ATTRIBUTE_NAME).Value, _
                                System.Web.HttpUtility.HtmlDecode(xnOption.Attributes("value").Value)))
            Next
        End If
    End Sub
#End Region

End Class
