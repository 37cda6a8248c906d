' Builds a table-based panel from an XML node and renders it with an optional clickable title bar
' above a single client cell. ImportXMLNode must run first: it sets the ID from the node's uid,
' reads the flags, stores the manager and picks a PanelLayout, all of which Load then reads to
' build the rows. Visibility is kept in the session under VISIBLE_KEY plus the ID.
' OnProcessCommand flips it on HIDE_PANEL or SHOW_PANEL commands aimed at this ID. Render writes
' nothing while the panel is hidden; otherwise it writes the title row, the client cell's children
' and whatever OnRenderPanel adds.
Imports System
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports Microsoft.VisualBasic
Imports System.Xml

Imports SharedLib

''' <summary>Base class to derive different types of panels</summary>
''' <remarks><P>One of the central concepts in the whole framework. Use your own derived
''' classes instead of this directly. Keeps some options and management stuff together.</P></remarks>
Public Class BasePanel

    Inherits Table

    ''' <summary>
    ''' Prefix of the session key; appending the control ID gives each panel its own visibility
    ''' entry.
    ''' </summary>
    Private Const VISIBLE_KEY As String = "VISIBLE_KEY"
    ''' <summary>
    ''' Set only by ImportXMLNode; Load hands it to PostbackRefProvider, so it must be set before
    ''' Load.
    ''' </summary>
    Private _myManager As MasterFrame

    ''' <summary>
    ''' Created in Load as the only cell of the last row; Nothing before Load runs.
    ''' </summary>
    Private _clientCell As TableCell

    Private _name As String
    Private _iconFile As String
    Private _isDockable As Boolean
    Private _isAutohide As Boolean
    Private _isTitleBarNeeded As Boolean
    Private _isMinimizedOnStartup As Boolean

    ''' <summary>
    ''' Set together with Width from the XML width attribute; keeps its default when that attribute
    ''' is empty.
    ''' </summary>
    Private _originalWidth As Unit

    Private _layout As PanelLayout
    ''' <summary>
    ''' The node last passed to ImportXMLNode.
    ''' </summary>
    Private _myXmlNode As XmlNode

    ''' <summary>
    ''' Built in ImportXMLNode from the node's options child.
    ''' </summary>
    Private _options As OptionsCollection

    ''' <summary>
    ''' Whatever GetAttributeSafe returned for the location attribute, stored unchecked.
    ''' </summary>
    Private _location As String
    Private _myNode As XmlNode

    Public Property Name() As String
        Get
            Return _name
        End Get
        Set(ByVal Value As String)
            _name = Value
        End Set
    End Property

    Public Property Layout() As PanelLayout
        Get
            Return _layout
        End Get

        Set(ByVal Value As PanelLayout)
            _layout = Value
        End Set
    End Property

    Public Property IconFile() As String
        Get
            Return _iconFile
        End Get
        Set(ByVal Value As String)
            _iconFile = Value
        End Set
    End Property

    Public Property OriginalWidth() As Unit
        Get
            Return _originalWidth
        End Get
        Set(ByVal Value As Unit)
            _originalWidth = Value
        End Set
    End Property

    Public Property MyXmlNode() As XmlNode
        Get
            Return _myXmlNode
        End Get

        Set(ByVal Value As XmlNode)
            _myXmlNode = Value
        End Set
    End Property

    Public Property IsDockable() As Boolean
        Get
            Return _isDockable
        End Get
        Set(ByVal Value As Boolean)
            _isDockable = Value
        End Set
    End Property

    Public Property IsAutohide() As Boolean
        Get
            Return _isAutohide
        End Get
        Set(ByVal Value As Boolean)
            _isAutohide = Value
        End Set
    End Property
    Public Property IsTitleBarNeeded() As Boolean
        Get
            Return _isTitleBarNeeded
        End Get
        Set(ByVal Value As Boolean)
            _isTitleBarNeeded = Value
        End Set
    End Property

    Public Property IsMinimizedOnStartup() As Boolean
        Get
            Return _isMinimizedOnStartup
        End Get
        Set(ByVal Value As Boolean)
            _isMinimizedOnStartup = Value
        End Set
    End Property


    Public Property Options() As OptionsCollection
        Get
            Return _options
        End Get
        Set(ByVal Value As OptionsCollection)
            _options = Value
        End Set
    End Property

    Public Property Location() As String
        Get
            Return _location
        End Get
        Set(ByVal Value As String)
            _location = Value
        End Set
    End Property


    ''' <summary>
    ''' Inheritors put their content into this cell; Render writes its child controls.
    ''' </summary>
    Public ReadOnly Property ClientCell() As TableCell
        Get
            Return _clientCell
        End Get
    End Property

    ''' <summary>
    ''' With no session entry, the default is hidden when the panel is autohide or minimized on
    ''' startup. For example, IsAutohide True with no entry gives False. The setter needs Page and
    ''' its session, so it only works once the control sits on a page.
    ''' </summary>
    Public Property IsVisible() As Boolean
        Get
            Dim sessKey As String = VISIBLE_KEY & Me.ID
            ' A stored Boolean converts to "True" or "False", never empty, so only a missing entry
            ' falls back to the flags.
            If Page.Session(sessKey) Is Nothing OrElse CStr(Page.Session(sessKey)) = String.Empty Then
                Return Not (_isMinimizedOnStartup Or _isAutohide)
            Else
                Return CBool(Page.Session(sessKey))
            End If
        End Get
        Set(ByVal Value As Boolean)
            Dim sessKey As String = VISIBLE_KEY & Me.ID
            Page.Session(sessKey) = Value
        End Set
    End Property

    Private Sub BasePanel_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load

        ' Supplies the postback script that the title and icon cells run when clicked.
        Dim PRP As New PostbackRefProvider(MyManager)

        ' Nothing is kept in view state; the rows are rebuilt on every Load and visibility comes
        ' from the session.
        Me.EnableViewState = False

        Me.BackColor = Layout.BackgroundColor

        Me.Attributes.Add("border", "0")
        Me.BorderStyle = BorderStyle.None

        Me.CellPadding = 0
        Me.CellSpacing = 0

        ' A border is drawn only for a positive layout width; zero or less leaves the table
        ' borderless.
        If _layout.BorderWidth > 0 Then
            Me.BorderWidth = Unit.Pixel(_layout.BorderWidth)
            Me.BorderColor = _layout.BorderColor
            Me.BorderStyle = BorderStyle.Solid
        Else
            Me.BorderStyle = BorderStyle.None
        End If

        If Layout.PanelBackgroundImageFile <> String.Empty Then
            Me.BackImageUrl = Layout.PanelBackgroundImageFile

        End If


        ' First row: title needed for drag
        If IsTitleBarNeeded Then

            ' The title row is always Rows(0); Render depends on this position.
            Me.Rows.Add(New TableRow)
            Me.Rows(0).Cells.Add(New TableCell)

            Dim cl0 As TableCell = Me.Rows(0).Cells(0)
            cl0.BackColor = _layout.TitleBackgroundColor
            cl0.Width = Unit.Percentage(100)
            ' TitleHeight goes through its string form, so 20 becomes "20", which Unit.Parse reads
            ' as 20 pixels.
            cl0.Height = Unit.Parse(_layout.TitleHeight.ToString)

            ' A nested one-row table holds two cells: the title text on the left and the icon on
            ' the right.
            Dim tb As New Table
            tb.Attributes.Add("border", "0")
            tb.CellPadding = 0
            tb.CellSpacing = 0
            tb.Width = Unit.Percentage(100)
            tb.Rows.Add(New TableRow)
            tb.BorderStyle = BorderStyle.None
            cl0.Controls.Add(tb)
            If Layout.TitleBackgroundImageFile <> String.Empty Then
                tb.BackImageUrl = Layout.TitleBackgroundImageFile

            End If

            Dim lcTitleCell As New TableCell
            lcTitleCell.VerticalAlign = VerticalAlign.Middle
            lcTitleCell.HorizontalAlign = HorizontalAlign.Left
            lcTitleCell.Font.Bold = False
            lcTitleCell.Font.Size = FontUnit.Parse("7pt")
            lcTitleCell.Font.Name = "Tahoma, Verdana"

            lcTitleCell.ForeColor = _layout.TitleForeColor

            tb.Rows(0).Cells.Add(lcTitleCell)

            Dim lcXCell As New TableCell
            lcXCell.VerticalAlign = VerticalAlign.Middle
            lcXCell.HorizontalAlign = HorizontalAlign.Right
            tb.Rows(0).Cells.Add(lcXCell)

            Dim lbTitle As New Label
            lbTitle.Text = "&nbsp;" + _name
            Dim xImage As New HTMLControls.HtmlImage
            xImage.Src = IconFile
            xImage.Attributes.Add("title", "Hide " + Me.Name)
            lbTitle.Style.Add("cursor", "hand")
            xImage.Style.Add("cursor", "hand")

            ' Both the title cell and the icon cell post HIDE_PANEL with this ID as target, which
            ' OnProcessCommand handles.
            Dim clickHandler As String = PRP.getPostbackRef("HIDE_PANEL", Me.ID, "")

            ' Hover swaps the text colour between the layout's selected and title colours, using
            ' their names.
            lcTitleCell.Attributes.Add("onmouseover", String.Format("this.style.color='{0}'", Layout.SelectedForeColor.Name))
            lcTitleCell.Attributes.Add("onmouseout", String.Format("this.style.color='{0}'", Layout.TitleForeColor.Name))

            lcTitleCell.Attributes.Add("onclick", clickHandler)
            lcXCell.Attributes.Add("onclick", clickHandler)

            lcTitleCell.Controls.Add(lbTitle)
            lcXCell.Controls.Add(xImage)

        End If

        ' The client row is always last, so i is 1 with a title bar and 0 without.
        Me.Rows.Add(New TableRow) : Dim i As Integer = Me.Rows.Count - 1
        _clientCell = New TableCell
        _clientCell.Width = Unit.Percentage(100)
        ' same as table
        Me.Rows(i).Cells.Add(_clientCell)

        ' Runs after the rows exist, so overrides can use ClientCell.
        AfterInitialize()
    End Sub
    ''' <summary>
    ''' Autohide panels are reset to hidden on every Load. Minimized-on-startup panels are hidden
    ''' only on the first, non-postback request; after that the session value set by commands is
    ''' kept.
    ''' </summary>
    Overridable Sub AfterInitialize()
        If IsAutohide Then
            IsVisible = False
        ElseIf Not Page.IsPostBack AndAlso IsMinimizedOnStartup Then
            IsVisible = False
        End If
    End Sub

    ''' <summary>
    ''' xn must carry a uid attribute, because the ID is built from its Value. Boolean attributes
    ''' count as true only when they lowercase to "true", so "yes" or "1" give False.
    ''' </summary>
    Public Sub ImportXMLNode(ByVal xn As XmlNode, ByVal mgr As MasterFrame, ByVal defLayoutNode As PanelLayout)

        ' important!!! panelID is the unique id for serverside id too!!!!
        Me.ID = "pnl_tbl_" & xn.Attributes("uid").Value

        _myManager = mgr
        MyXmlNode = xn

        Dim strValue As String

        strValue = GetAttributeSafe(xn, "backgroundColor")

        If (strValue <> String.Empty) Then
            ' The colour stored here is copied into the layout further down, and Load then applies
            ' it as the background.
            Me.BackColor = Drawing.Color.FromName(strValue)
        End If

        strValue = GetAttributeSafe(xn, "name")

        If (strValue <> String.Empty) Then
            Me.Name = strValue
        End If

        strValue = GetAttributeSafe(xn, "width")

        If (strValue <> String.Empty) Then
            ' Unit.Parse accepts values such as "250px" or "50%".
            Me.Width = Unit.Parse(strValue)
            Me.OriginalWidth = Me.Width
        End If

        strValue = GetAttributeSafe(xn, "height")

        If (strValue <> String.Empty) Then
            Me.Height = Unit.Parse(strValue)
        End If

        strValue = GetAttributeSafe(xn, "isDockable")

        If (strValue = String.Empty) Then
            Me.IsDockable = False
        Else
            Me.IsDockable = (strValue.ToLower = "true")
        End If

        strValue = GetAttributeSafe(xn, "iconFile")

        If (strValue = String.Empty) Then
            Me.IconFile = ""
        Else
            Me.IconFile = strValue
        End If


        strValue = GetAttributeSafe(xn, "isAutohide")

        If (strValue = String.Empty) Then
            Me.IsAutohide = False
        Else
            Me.IsAutohide = (strValue.ToLower = "true")
        End If


        ' only valid if autohide
        strValue = GetAttributeSafe(xn, "isTitleBarNeeded")

        ' The title bar defaults to shown, unlike the other flags, which default to False.
        If (strValue = String.Empty) Then
            Me.IsTitleBarNeeded = True
        Else
            Me.IsTitleBarNeeded = (strValue.ToLower = "true")
        End If

        strValue = GetAttributeSafe(xn, "isMinimizedOnStartup")


        If (strValue = String.Empty) Then
            Me.IsMinimizedOnStartup = False
        Else
            Me.IsMinimizedOnStartup = (strValue.ToLower = "true")
        End If

        ' parse options
        Me.Options = New OptionsCollection(xn.SelectSingleNode("options"))


        ' a panel may not have a  separate layout
        Dim xnLayout As XmlNode = xn.SelectSingleNode("panelLayout")

        ' With no panelLayout child, the layout comes from defLayoutNode; otherwise mgr builds it
        ' from the child node.
        If xnLayout Is Nothing Then
            Me.Layout = defLayoutNode.Clone
        Else
            Me.Layout = mgr.GetPanelLayout(xnLayout)
        End If
        ' The panel's own backgroundColor, read above, goes into its layout, which Load applies.
        If Not Me.BackColor.IsEmpty Then Layout.BackgroundColor = Me.BackColor

        ' Without a title bar there is nothing to drag, so docking is turned off whatever
        ' isDockable said, and the title height is zeroed.
        If Not IsTitleBarNeeded Then
            Layout.TitleHeight = 0
            IsDockable = False
        End If
        strValue = GetAttributeSafe(xn, "location")
        Me.Location = strValue

    End Sub

    Public ReadOnly Property MyManager() As MasterFrame
        Get
            Return _myManager
        End Get
    End Property

    ''' <summary>
    ''' Acts only when the target equals this panel's ID. It then sets the visibility and reports
    ''' through the ByRef bCancelBubble that the command was handled. Any other command leaves
    ''' bCancelBubble unchanged.
    ''' </summary>
    Overridable Sub OnProcessCommand(ByVal cmd As String, ByVal cmdTarget As String, ByVal cmdParams As String, ByRef bCancelBubble As Boolean)
        ' Hide or show panels
        If (cmd = "HIDE_PANEL" Or cmd = "SHOW_PANEL") AndAlso cmdTarget = Me.ID Then

            IsVisible = (cmd = "SHOW_PANEL")
            bCancelBubble = True
        End If
    End Sub

    ''' <summary>
    ''' A hidden panel writes nothing, not even the table tag. The table is written by hand rather
    ''' than through the base rendering.
    ''' </summary>
    Protected Overrides Sub Render(ByVal writer As System.Web.UI.HtmlTextWriter)

        If Not IsVisible Then
            Return
        End If

        Try
            Me.RenderBeginTag(writer)
            Dim titleIndex As Integer = 0

            ' More than one row is taken to mean a title row at index 0. With a title bar Count is
            ' 2 and titleIndex becomes 1; without one, titleIndex stays 0.
            If Rows.Count > 1 Then
                Rows(0).RenderControl(writer)
                titleIndex = 1
            End If

            Rows(titleIndex).RenderBeginTag(writer)


            ' Only the client cell's tags and children are written for the last row, with the hook
            ' output placed inside the cell before it closes.
            _clientCell.RenderBeginTag(writer)

            For Each ctrl As Control In _clientCell.Controls
                ctrl.RenderControl(writer)
            Next

            ' allow inheritors to render after this
            OnRenderPanel(writer)


            _clientCell.RenderEndTag(writer)

            Rows(titleIndex).RenderEndTag(writer)

            Me.RenderEndTag(writer)

        Catch ex As Exception
            ' On an exception, a red paragraph with the message, source, method, trace and inner
            ' message goes into the page output instead.
            If Not writer Is Nothing Then


                Dim strException As String = "<P style=""color:red;"">"
                strException += "Exception: " + ex.Message + "<BR/>"
                If Not ex.Source Is String.Empty Then
                    strException += "Source: " + ex.Source.ToString() + "<BR/>"
                End If
                If Not ex.TargetSite Is Nothing Then
                    strException += "Method: " + ex.TargetSite.Name.ToString() + "<BR/>"
                End If
                If Not ex.StackTrace Is Nothing Then
                    strException += "Trace: " + ex.StackTrace.ToString() + "<BR/>"
                End If
                If Not ex.InnerException Is Nothing Then
                    strException += "Inner Exception: " + ex.InnerException.Message + "<BR/>"
                End If
                strException += "</P>"

                writer.Write(strException)
            End If
        End Try

    End Sub

    ''' <summary>
    ''' Empty by default; an override's output appears inside the client cell after its child
    ''' controls.
    ''' </summary>
    Protected Overridable Sub OnRenderPanel(ByVal writer As HtmlTextWriter)
    End Sub

End Class
