Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.Caching
Imports System.Reflection
Imports System.Drawing

Public Class MasterFrame
    Inherits System.Web.UI.WebControls.WebControl
    Implements IPostBackEventHandler

    ''' <summary>
    ''' A panel Location must name a table 0 to 9 and a cell 0 to 4, or placing it fails with an
    ''' index error.
    ''' </summary>
    Public Const TABLES_COUNT As Integer = 10
    Public Const COLUMNS_PER_TABLE As Integer = 5
    Public Const MASTER_TABLE_SPACING As Integer = 0
    Public Const MASTER_TABLE_PADDING As Integer = 0

    ''' <summary>
    ''' Minutes of absolute expiry for both cached XML files.
    ''' </summary>
    Public Const CACHING_TIME As Integer = 15

    ''' <summary>
    ''' Error paths that contain this text produce no error report on the first request.
    ''' </summary>
    Public Const GET_ASPX_VER As String = "get_aspx_ver"

    ''' <summary>
    ''' Session keys; the stored values are UIDs, an element UID, a page number and a flag, never
    ''' the objects themselves.
    ''' </summary>
    Public Const CURRENT_BOOK_KEY As String = "CURRENT_BOOK_KEY"
    Public Const CURRENT_DOC_KEY As String = "CURRENT_DOC_KEY"
    Public Const CURRENT_ELEMENT_KEY As String = "CURRENT_ELEMENT_KEY"
    Public Const CURRENT_PAGE_KEY As String = "CURRENT_PAGE_KEY"

    Public Const PRELOAD_CONTROL_KEY As String = "PRELOAD_CONTROL_KEY"

    Public Const WEB_CONTACT_CONTROL_NAME As String = "webcontact.ascx"

    Private _panels As New PanelCollection
    Private _tables(TABLES_COUNT - 1) As Table
    ''' <summary>
    ''' Set in PreRender for each table that holds a visible panel; Render writes only flagged
    ''' tables.
    ''' </summary>
    Private _tableMarks(TABLES_COUNT - 1) As Boolean

    ''' <summary>
    ''' Built on first use from the cached store XML, and reset to Nothing by OnRemoveCallback so
    ''' the next access rebuilds it from the reloaded file.
    ''' </summary>
    Private _store As Store

    Private ReadOnly Property StoreXDoc() As System.Xml.XmlDocument
        Get
            ' MapPath resolves the application-relative path against the current page.
            Dim fn As String = Me.MapPath(StoreFile)
            ' The entry is read once, so one that expires meanwhile still gives this document.
            Dim xdoc As System.Xml.XmlDocument = DirectCast(Me.Page.Cache.Item(SharedLib.STORE_FILE), System.Xml.XmlDocument)
            If xdoc Is Nothing Then
                xdoc = New System.Xml.XmlDocument
                xdoc.Load(fn)
                ' The entry is dropped when the file changes or 15 minutes after insertion, since
                ' the sliding expiry is zero. The document is shared by all requests.
                me.Page.Cache.Insert(SharedLib.STORE_FILE, xdoc, New CacheDependency(fn), DateTime.Now.AddMinutes(CACHING_TIME), TimeSpan.Zero, CacheItemPriority.Normal, AddressOf OnRemoveCallback)
            End If
            Return xdoc
        End Get
    End Property

    Public ReadOnly Property SearchIdx() As System.Xml.XmlDocument
        Get
            Dim fn As String = Me.MapPath(SearchIdxFile)
            Dim xdoc As System.Xml.XmlDocument = DirectCast(Me.Page.Cache.Item(SharedLib.SEARCH_IDX_FILE), System.Xml.XmlDocument)
            If xdoc Is Nothing Then
                xdoc = New System.Xml.XmlDocument
                xdoc.Load(fn)
                ' No removal callback here, because this control holds nothing derived from the
                ' index.
                Me.Page.Cache.Insert(SharedLib.SEARCH_IDX_FILE, xdoc, New CacheDependency(fn), DateTime.Now.AddMinutes(CACHING_TIME), TimeSpan.Zero)
            End If
            Return xdoc
        End Get
    End Property

    ''' <summary>
    ''' Runs on removal for any reason (expiry, file change, memory pressure), so the Store is
    ''' rebuilt from fresh XML on its next use.
    ''' </summary>
    Private Sub OnRemoveCallback(ByVal key As String, ByVal value As Object, ByVal reason As CacheItemRemovedReason)
        _store = Nothing
    End Sub

    Public ReadOnly Property Store() As Store
        Get
            If _store Is Nothing Then
                _store = New Store(StoreXDoc, Me)
            End If
            Return _store
        End Get
    End Property

    Public Shared ReadOnly Property StoreFile() As String
        Get
            Return "~/mpSys/_storeCfg.xml"
        End Get
    End Property

    Public Shared ReadOnly Property SearchIdxFile() As String
        Get
            Return "~/mpSys/_searchIdx.xml"
        End Get
    End Property

    ''' <summary>
    ''' Returns the array itself, so callers reach the same tables that Render writes.
    ''' </summary>
    Public ReadOnly Property Tables() As Table()
        Get
            Return _tables
        End Get
    End Property

    ''' <summary>
    ''' Only the UID is kept in session; each get looks it up in Store again. With no session value
    ''' the first book is used. The setter needs a non-Nothing book.
    ''' </summary>
    Public Property CurrentBook() As Book
        Get
            If Me.Page.Session(CURRENT_BOOK_KEY) Is Nothing Then
                Return Me.Store.Item(0)
            Else
                Return Me.Store.Item(CStr(Me.Page.Session(CURRENT_BOOK_KEY)))
            End If
        End Get
        Set(ByVal Value As Book)
            Me.Page.Session(CURRENT_BOOK_KEY) = Value.UID
        End Set
    End Property

    ''' <summary>
    ''' The stored UID is looked up in whichever book is current, so the book must be set before the
    ''' document, as Load and NAV both do.
    ''' </summary>
    Public Property CurrentDoc() As BaseDoc
        Get
            If Me.Page.Session(CURRENT_DOC_KEY) Is Nothing Then
                Return CurrentBook.Item(0)
            Else
                Return Me.CurrentBook.Item(CStr(Me.Page.Session(CURRENT_DOC_KEY)))
            End If
        End Get
        Set(ByVal Value As BaseDoc)
            Me.Page.Session(CURRENT_DOC_KEY) = Value.UID
        End Set
    End Property

    Public Property CurrentElementUID() As String
        Get
            Return CStr(Me.Page.Session(CURRENT_ELEMENT_KEY))
        End Get
        Set(ByVal Value As String)
            Me.Page.Session(CURRENT_ELEMENT_KEY) = Value
        End Set
    End Property

    ''' <summary>
    ''' Reads as 0 until a value is stored.
    ''' </summary>
    Public Property CurrentPage() As Integer
        Get
            If Me.Page.Session(CURRENT_PAGE_KEY) Is Nothing Then
                Return 0
            Else
                Return CInt(Me.Page.Session(CURRENT_PAGE_KEY))
            End If

        End Get
        Set(ByVal Value As Integer)
            Me.Page.Session(CURRENT_PAGE_KEY) = Value
        End Set
    End Property

    ''' <summary>
    ''' On a postback, this decides whether panels are built during Load, before postback events
    ''' run, or later.
    ''' </summary>
    Public Property PreloadControl() As Boolean
        Get
            If Me.Page.Session.Item(PRELOAD_CONTROL_KEY) Is Nothing Then
                Return False
            Else
                Return CBool(Me.Page.Session.Item(PRELOAD_CONTROL_KEY))
            End If
        End Get
        Set(ByVal Value As Boolean)
            Me.Page.Session.Item(PRELOAD_CONTROL_KEY) = Value
        End Set
    End Property

    Private Sub MasterFrame_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Me.EnableViewState = False

        Dim i As Integer
        ' The tables are rebuilt on every request with the same IDs, _grid_tbl_0 to _grid_tbl_9,
        ' so dynamic children get matching IDs across postbacks.
        For i = 0 To TABLES_COUNT - 1
            _tableMarks(i) = False

            Dim tbl As New Table
            tbl.EnableViewState = True
            tbl.ID = "_grid_tbl_" + i.ToString
            tbl.CellPadding = MASTER_TABLE_PADDING
            tbl.CellSpacing = MASTER_TABLE_SPACING
            tbl.BorderWidth = Unit.Pixel(0)

            Dim row As New TableRow
            row.BorderWidth = Unit.Pixel(0)
            row.BorderStyle = BorderStyle.None
            Dim cll As TableCell
            Dim j As Integer
            For j = 0 To COLUMNS_PER_TABLE - 1
                cll = New TableCell
                cll.VerticalAlign = VerticalAlign.Top
                cll.BorderStyle = BorderStyle.None
                cll.BorderWidth = Unit.Pixel(0)

                row.Cells.Add(cll)
            Next
            tbl.Rows.Add(row)

            _tables(i) = tbl
            Me.Controls.Add(tbl)
        Next

        ' Without preloading, panels are created later by OnProcessCommand or PreRender. Because
        ' LoadPanels builds only once, a NAV postback that changes the book first gets panels from
        ' the new book's setup.
        If (Me.Page.IsPostBack) Then
            If Me.PreloadControl Then Me.LoadPanels()
        Else
            ' aspxerrorpath is the query value that ASP.NET custom error redirects add. The path
            ' is HTML-encoded because the message is shown as HTML.
            If Me.Page.Request.QueryString.Count > 0 Then
                Dim errPage As String = Me.Page.Request.QueryString("aspxerrorpath")
                If (errPage <> String.Empty) AndAlso _
                    (Not (errPage.IndexOf(GET_ASPX_VER) >= 0)) Then
                    errPage = "A minor error occured with your request on page <B>" + Me.Page.Server.HtmlEncode(errPage) + "</B>"
                    errPage += "<BR/>Most probably, the webpage you were trying to access was renamed."
                    errPage += "<BR/>An e-mail was sent to our web support to check the status."
                    errPage += "<BR/>Please continue working from the current page. Thank you.<HR/>"
                    Me.ReportError(errPage)
                End If
            End If

            ' Without a startup target, state resets to the first book and document, an empty
            ' element and page 0. A target is parsed by CommandTarget. It resets the page only
            ' when its book or document differs from the current one, and is then cleared so it
            ' applies once.
            If Me.Page.Session.Item(SharedLib.STARTUP_TARGET_KEY) Is Nothing Then
                CurrentBook = Store.Item(0)
                CurrentDoc = CurrentBook.Item(0)
                CurrentElementUID = String.Empty
                CurrentPage = 0
            Else
                Dim ct As New SharedLib.CommandTarget(CStr(Me.Page.Session.Item(SharedLib.STARTUP_TARGET_KEY)))
                If CurrentBook.UID <> ct.BookUID OrElse CurrentDoc.UID <> ct.DocUID Then
                    CurrentPage = 0
                End If
                CurrentBook = Store.Item(ct.BookUID)
                CurrentDoc = CurrentBook.Item(ct.DocUID)
                CurrentElementUID = ct.ElementUID
                Me.Page.Session.Item(SharedLib.STARTUP_TARGET_KEY) = Nothing
            End If
            Me.LoadPanels()
        End If
    End Sub

    Public ReadOnly Property Panels() As PanelCollection
        Get
            Return _panels
        End Get
    End Property

    Private Sub LoadPanels()
        ' Runs at most once per request, whichever of Load, OnProcessCommand or PreRender calls it
        ' first.
        If Me.Panels.Count > 0 Then Exit Sub

        Dim curBk As Book = Me.CurrentBook
        ' The book's own panelSetup takes precedence over the store root's. With neither, the page
        ' has no panels.
        Dim pnlSetup As System.Xml.XmlNode = curBk.MyXMLNode.SelectSingleNode("panelSetup")

        If pnlSetup Is Nothing Then
            pnlSetup = Me.Store.XDoc.DocumentElement.SelectSingleNode("panelSetup")
            If pnlSetup Is Nothing Then Exit Sub
        End If

        Dim xnPnlLayout As System.Xml.XmlNode = pnlSetup.SelectSingleNode("panelLayout")
        Dim pnLayout As PanelLayout = Me.GetPanelLayout(xnPnlLayout)

        Dim itm As [Object]
        Dim bPnl As BasePanel
        Dim sTypeName As String
        Dim allInfo() As String
        Dim cTypePanel As System.Type
        Dim ro, co As Integer
        Dim xn As System.Xml.XmlNode
        ' Each panel's type attribute is resolved by Type.GetType, which needs an
        ' assembly-qualified name unless the type lives in this assembly or mscorlib. The instance
        ' is made with no constructor arguments and must derive from BasePanel.
        For Each xn In pnlSetup.SelectNodes("panels/panel")
            sTypeName = xn.Attributes("type").Value
            cTypePanel = Type.GetType(sTypeName)
            itm = Activator.CreateInstance(cTypePanel, BindingFlags.CreateInstance, Nothing, Nothing, Nothing)
            bPnl = DirectCast(itm, BasePanel)
            bPnl.ImportXMLNode(xn, Me, pnLayout)
            ' Location is read after ImportXMLNode as row:column; for example, 2:1 places the
            ' panel in the third table's second cell.
            allInfo = bPnl.Location.Split(":"c)
            ro = CInt(allInfo(0))
            co = CInt(allInfo(1))
            _tables(ro).Rows(0).Cells(co).Controls.Add(bPnl)
            _panels.Add(bPnl)
        Next
    End Sub

    Public Function GetPanelLayout(ByVal xn As System.Xml.XmlNode) As PanelLayout
        If xn Is Nothing Then
            ' Defaults: border 2, title height 25, black border, white background, dark gray title
            ' with white text, blue selected color, and no images.
            Return New PanelLayout(2, 25, _
                Drawing.Color.Black, Drawing.Color.White, _
                Drawing.Color.DarkGray, Drawing.Color.White, _
                Drawing.Color.Blue, _
                String.Empty, String.Empty)
        Else
            ' All nine attributes are required; a missing one throws. Color.FromName does not
            ' throw on an unknown name.
            Return New PanelLayout(CInt(xn.Attributes("borderWidth").Value), CInt(xn.Attributes("titleHeight").Value), _
                Drawing.Color.FromName(xn.Attributes("borderColor").Value), Drawing.Color.FromName(xn.Attributes("backgroundColor").Value), _
                Drawing.Color.FromName(xn.Attributes("titleBackgroundColor").Value), Drawing.Color.FromName(xn.Attributes("titleForeColor").Value), _
                Drawing.Color.FromName(xn.Attributes("selectedForeColor").Value), _
                xn.Attributes("titleBackgroundImageFile").Value, xn.Attributes("panelBackgroundImageFile").Value)
        End If
    End Function


    ''' <summary>
    ''' Does nothing if a caller already cancelled. The recursive calls below pass a literal False,
    ''' so their cancel result is lost and each branch sets bCancelBubble itself.
    ''' </summary>
    Public Sub OnProcessCommand(ByVal cmd As String, ByVal target As String, ByVal params As String, ByRef bCancelBubble As Boolean)
        If bCancelBubble Then Exit Sub
        Select Case cmd
            Case "NAV"
                Dim crTarg As New SharedLib.CommandTarget(target)
                ' DEFAULT_PARAMETER means leave unchanged. Setting a book or document resets the
                ' page to 0, and the element is always replaced.
                If crTarg.BookUID <> SharedLib.CommandTarget.DEFAULT_PARAMETER Then
                    CurrentBook = Store.Item(crTarg.BookUID)
                    CurrentPage = 0
                End If
                If crTarg.DocUID <> SharedLib.CommandTarget.DEFAULT_PARAMETER Then
                    CurrentDoc = CurrentBook.Item(crTarg.DocUID)
                    CurrentPage = 0
                End If
                CurrentElementUID = crTarg.ElementUID
                bCancelBubble = True

            Case "NAV_FORWARD", "NAV_BACKWARD"
                Dim xnT As System.Xml.XmlNode
                If cmd = "NAV_BACKWARD" Then
                    ' The Store supplies a history node whose cmdName and cmdTarget are replayed
                    ' through a recursive call.
                    xnT = Store.GetPrevTarget
                Else
                    xnT = Store.GetNextTarget
                End If

                If xnT IsNot Nothing Then
                    cmd = xnT.Attributes("cmdName").Value
                    Dim xnDoc As System.Xml.XmlNode = xnT.SelectSingleNode("doc")
                    If xnDoc Is Nothing Then
                        target = xnT.Attributes("cmdTarget").Value
                        Me.OnProcessCommand(cmd, target, params, False)
                        bCancelBubble = True
                    ElseIf (xnDoc.Attributes("vpSupport") Is Nothing) OrElse _
                        (xnDoc.Attributes("vpSupport").Value.ToLower <> "true") Then
                        target = xnT.Attributes("cmdTarget").Value
                        Me.OnProcessCommand(cmd, target, params, False)
                        bCancelBubble = True
                    ElseIf xnDoc.Attributes("vpSupport").Value.ToLower = "true" Then
                        Dim urlAddr As String = xnDoc.Attributes("name").Value
                        urlAddr = SharedLib.UtilityFunctions.CreateVPAddress(urlAddr)
                        Me.Page.Response.Redirect(urlAddr)
                        bCancelBubble = True
                    End If

                End If
                ' Also runs when there is no history node. In that case nothing was cancelled, so
                ' the panels still receive NAV_FORWARD or NAV_BACKWARD.
                CurrentPage = 0

            Case "SEND_BASKET"
                Dim bDoc As BaseDoc
                ' Finds web-control documents whose source path contains webcontact.ascx.
                ' vpSupport must parse with CBool, for example true or False. Cancel is never set
                ' here, so the panels also receive SEND_BASKET.
                For Each bDoc In Me.CurrentBook
                    If (bDoc.DocType = BaseDoc.ENUM_DOC_TYPE.WEB_CONTROL) AndAlso (bDoc.SourceFile.IndexOf(WEB_CONTACT_CONTROL_NAME) >= 0) Then
                        If CBool(bDoc.MyXMLNode.Attributes("vpSupport").Value) Then
                            Me.Page.Response.Redirect(bDoc.MyXMLNode.Attributes("vpAddress").Value)
                        Else
                            Me.OnProcessCommand("NAV", String.Format("dc({0})", bDoc.UID), String.Empty, False)
                        End If
                    End If
                Next
        End Select

        ' Panels may first be created here. They are offered the command in setup order, and the
        ' first one that cancels stops the rest.
        LoadPanels()
        If Not bCancelBubble Then
            Dim bpanel As BasePanel
            For Each bpanel In _panels
                bpanel.OnProcessCommand(cmd, target, params, bCancelBubble)
                If bCancelBubble Then Exit Sub
            Next
        End If
    End Sub

    ''' <summary>
    ''' Marks every table row that holds a visible panel, so Render writes only those rows. A
    ''' panel's maxWidth applies only when no other cell in its row has visible panels.
    ''' visibleElsewhere is only compared with zero.
    ''' </summary>
    Private Sub MasterFrame_PreRender(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.PreRender
        ' Covers requests where neither Load nor a command built the panels.
        If _panels.Count < 1 Then Me.LoadPanels()

        Dim bpanel As BasePanel
        For Each bpanel In _panels
            Dim allInfo() As String = bpanel.Location.Split(":"c)
            Dim ro, co As Integer
            ro = CInt(allInfo(0))
            co = CInt(allInfo(1))

            If bpanel.IsVisible Then

                _tableMarks(ro) = True

                If bpanel.Options.Item("maxWidth") IsNot Nothing Then
                    Dim visibleElsewhere, maxW As Integer

                    visibleElsewhere = 0
                    maxW = CInt(bpanel.Options.Item("maxWidth"))
                    Dim j As Integer
                    For j = 0 To Me.Tables(ro).Rows(0).Cells.Count - 1

                        If j <> co Then
                            Dim tc2 As TableCell = Me.Tables(ro).Rows(0).Cells(j)
                            Dim bpanel2 As BasePanel
                            ' Every control in a neighbouring cell is cast to BasePanel, so any
                            ' other control type there throws.
                            For Each bpanel2 In tc2.Controls
                                If bpanel2.IsVisible Then visibleElsewhere += tc2.Controls.Count
                            Next
                        End If

                    Next

                    If visibleElsewhere = 0 Then
                        bpanel.Width = System.Web.UI.WebControls.Unit.Pixel(maxW)
                    End If
                End If

            End If
        Next
    End Sub

    Protected Overrides Sub Render(ByVal writer As System.Web.UI.HtmlTextWriter)
        Me.RenderBeginTag(writer)
        Dim ctl As WebControl
        ' Every child must be a WebControl, since the loop variable is typed that way. Labels from
        ' ReportError render here, ahead of the tables.
        For Each ctl In Me.Controls
            If Not (TypeOf (ctl) Is Table) Then
                ctl.RenderControl(writer)
            End If
        Next

        Dim j As Integer
        For j = 0 To MasterFrame.TABLES_COUNT - 1
            If _tableMarks(j) Then Me.Tables(j).RenderControl(writer)
        Next

        Dim cp As String = Me.Store.Copyright
        ' The product link is added only on first requests. A true noLink attribute on the store
        ' root swaps the text link for an image link.
        If Not me.Page.IsPostBack Then
            Dim showTitle As Boolean = True
            If Not Me.Store.XDoc.DocumentElement.Attributes("noLink") Is Nothing Then
                showTitle = Not CBool(Me.Store.XDoc.DocumentElement.Attributes("noLink").Value)
            End If
            If showTitle Then
                cp += String.Format(" Powered by <A href=""{0}"">MWD</A>", "http://www.sitebuilder.example/product.aspx")
            Else
                cp += String.Format("<A HREF=""{0}""><IMG SRC=""mpSys/images/pxl.gif"" BORDER=""0""></A>", "http://www.sitebuilder.example/product.aspx")
            End If
        End If
        writer.Write(cp)

        Me.RenderEndTag(writer)
    End Sub

    Public Sub ReportError(ByVal sMsg As String)
        Dim lbl As New Label()
        lbl.CssClass = "errorMessage"
        ' The label shows the message as given. The debug details below are added afterwards for
        ' the mail only, and the text is rendered as HTML.
        lbl.Text = sMsg
        sMsg += "<BR/><HR/>Debug info:<BR/>" + Chr(13) + Chr(10)
        sMsg += String.Format("Host info: {0} | {1} | {2} <BR/>", _
                              Me.Page.Request.UserHostAddress, _
                              Me.Page.Request.UserHostName, _
                              Me.Page.Request.UserAgent) + Chr(13) + Chr(10)
        sMsg += Me.Page.Request.Url.AbsoluteUri

        ' Index 0 puts the label first, so Render writes it before the tables.
        Me.Controls.AddAt(0, lbl)
        ' Mail is sent only when both the support address and the server are set. Its result and
        ' any exception are ignored.
        If Me.Store.SupportEmail <> String.Empty Then
            If Me.Store.SMTPServerID <> String.Empty Then
                Try
                    Dim smtpMailer As New dalleRix.Mailer.SMTPMailer(Me.Store.SMTPServerID)
                    smtpMailer.SendMail(Me.Store.SupportEmail, _
                       "your_website@yourcompany.com", "Website error ", sMsg, False, Web.Mail.MailFormat.Html)
                Catch e As Exception
                End Try
            End If
        End If
    End Sub

    Public Sub ReportError(ByRef ex As Exception)
        Dim erMsg As String
        ' Parts are joined with no separators and passed on as the label text.
        erMsg = "Exception: " & ex.Message
        If ex.Source IsNot String.Empty Then
            erMsg += "Source: " & ex.Source.ToString
        End If
        If ex.TargetSite IsNot Nothing Then
            erMsg += "Method: " & ex.TargetSite.Name.ToString
        End If
        If ex.StackTrace IsNot Nothing Then
            erMsg += "Trace: " & ex.StackTrace.ToString
        End If
        If ex.InnerException IsNot Nothing Then
            erMsg += "Inner Exception: " & ex.InnerException.Message
        End If
        ReportError(erMsg)
    End Sub

    Public Function MapPath(ByVal pth As String) As String
        Return Me.Page.MapPath(pth)
    End Function

    ''' <summary>
    ''' The argument is split on COMMAND_SEPARATOR into command, target and params, so it needs at
    ''' least three parts.
    ''' </summary>
    Public Sub RaisePostBackEvent(ByVal eventArgument As String) Implements System.Web.UI.IPostBackEventHandler.RaisePostBackEvent
        Dim enVals() As String = eventArgument.Split(SharedLib.COMMAND_SEPARATOR)
        OnProcessCommand(enVals(0), enVals(1), enVals(2), False)
    End Sub

    ''' <summary>
    ''' Starts from the parent, not the control itself, and returns the nearest enclosing
    ''' MasterFrame, or Nothing if there is none.
    ''' </summary>
    Public Shared Function FindParent(ByVal ctl As Control) As MasterFrame
        If ctl Is Nothing Then Return Nothing
        Dim ctlParent As Control = ctl.Parent
        While (ctlParent IsNot Nothing) AndAlso _
                     Not (TypeOf (ctlParent) Is MasterFrame)
            ctlParent = ctlParent.Parent
        End While
        Return DirectCast(ctlParent, MasterFrame)
    End Function

End Class
