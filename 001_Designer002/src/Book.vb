' Defines the book node, which carries a UID, a name shown as its tree label, and template and
' stylesheet file paths, and which accepts a TOC collection and a panels setup folder as children.
' The two file paths are saved and loaded as attributes after the base uid and name.
Imports System.ComponentModel
Imports SharedLib.UtilityFunctions

Public Class Book
    Inherits BaseElement
    Implements IObjectWithUID, IObjectWithName

    Public Const TAG_NAME As String = "book"

    Private _uid As String
    Private _templateFile As String
    Private _cssFile As String

    Public Property UID() As String Implements IObjectWithUID.UID
        Get
            Return _uid
        End Get
        Set(ByVal Value As String)
            _uid = Value
        End Set
    End Property

    ''' <summary>
    ''' Name is the node's displayed text, so renaming relabels the tree node and changes the saved
    ''' name attribute.
    ''' </summary>
    Public Property Name() As String Implements IObjectWithName.Name
        Get
            Return [Text]
        End Get
        Set(ByVal Value As String)
            [Text] = Value
        End Set
    End Property

    <Browsable(True)> _
    <Description("XSL Template to use for webbook's display (used by Site navigator to display the TreeMenu)")> _
    <Editor(GetType(UITE_ProjectFile), GetType(System.Drawing.Design.UITypeEditor))> _
    <Category("Properties")> _
    Public Property TemplateFile() As String
        Get
            Return _templateFile
        End Get
        Set(ByVal Value As String)
            _templateFile = Value
        End Set
    End Property

    <Description("Stylesheet to use with this book")> _
    <Category("Properties")> _
    <Browsable(True)> _
    <Editor(GetType(UITE_ProjectFile), GetType(System.Drawing.Design.UITypeEditor))> _
    Public Property CSSFile() As String
        Get
            Return _cssFile
        End Get
        Set(ByVal Value As String)
            _cssFile = Value
        End Set
    End Property

    ''' <summary>
    ''' Registers the accepted child types with count limits that CanAccept, the Add menu and
    ''' Validate all read; edit menu items are enabled, and the default label is WebBook.
    ''' </summary>
    Public Sub New()
        MyBase.new()
        ImageIndex = 6
        SelectedImageIndex = 7
        MyAcceptList.Add(New AcceptListItem(GetType(TOCItemsCollection), 1, 1))
        MyAcceptList.Add(New AcceptListItem(GetType(PanelsSetupFolder), 0, 1))
        IsEditMenuNeeded = True
        TagName = TAG_NAME
        Text = "WebBook"
    End Sub

    Friend Overrides Function SaveAttributes() As String
        Dim ss As String = MyBase.SaveAttributes
        ' Written after the base uid and name, and read back under the same attribute names in
        ' LoadAttributes.
        ss &= SaveAttribute("templateFile", _templateFile)
        ss &= SaveAttribute("cssFile", _cssFile)
        Return ss
    End Function

    ''' <summary>
    ''' Both file attributes must be present; a missing one throws and is logged by
    ''' CreateFromXmlNode, and a missing cssFile still leaves templateFile already read.
    ''' </summary>
    Friend Overrides Sub LoadAttributes(ByVal xn As System.Xml.XmlNode)
        MyBase.LoadAttributes(xn)
        _templateFile = xn.Attributes("templateFile").Value
        _cssFile = xn.Attributes("cssFile").Value
    End Sub
End Class
