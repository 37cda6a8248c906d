' Shows the manager's current document in the panel's client cell, choosing how by its type. A web
' control document is loaded as a user control: PreRender adds it the first time it becomes
' current and sets PreloadControl, and Load then re-adds it early on later requests. XML documents
' go through their XSLT template, and HTML files are written out directly. Item lists are shown
' whole, split into pages and rows by GetData2Render and RenderData, or as the single item picked
' by CurrentElementUID. Paging links post commands that OnProcessCommand turns into changes of
' CurrentPage.
Imports Microsoft.VisualBasic
Imports SharedLib
Imports System
Imports System.Drawing
Imports System.IO
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Xml
Imports System.Xml.Xsl


Public Class Content
    Inherits BasePanel

    ' The document whose control Load added on this request; Nothing when it added none.
    Private _preloadedDoc As BaseDoc

    Private Sub Content_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        ClientCell.VerticalAlign = VerticalAlign.Top
        ClientCell.HorizontalAlign = HorizontalAlign.Left

        ' Preload Web Control
        If MyManager.PreloadControl Then
            ' This implementation will works if back button use only within the Content Panel
            Dim dc As BaseDoc = MyManager.CurrentDoc
            ' Only a WEB_CONTROL document is preloaded. Adding it in Load lets the control take
            ' part in this request's postback data and event handling, which adding it in
            ' PreRender is too late for.
            If dc.DocType = BaseDoc.ENUM_DOC_TYPE.WEB_CONTROL Then
                ClientCell.Controls.Add(LoadUserControl(dc.SourceFile))
                ' Remembered so PreRender can see that this document's control is already in the
                ' cell, and does not clear and load it a second time.
                _preloadedDoc = dc
            End If
        End If

    End Sub

    ''' <summary>
    ''' When a WEB_CONTROL document becomes current, the first time or in place of another one that
    ''' Load added, its control is loaded here and PreloadControl is set, so later requests load
    ''' it in Load instead. Moving to any other type clears the cell and resets the flag.
    ''' </summary>
    Private Sub Content_PreRender(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.PreRender
        Dim dc As BaseDoc = MyManager.CurrentDoc
        If dc.DocType = BaseDoc.ENUM_DOC_TYPE.WEB_CONTROL Then
            ' Reference comparison. A different document, or one that Load did not add, means the
            ' cell is empty or holds another control, so it is emptied before the new one goes in.
            If dc IsNot _preloadedDoc Then
                ClientCell.Controls.Clear()
                Dim webObj As UserControl = LoadUserControl(dc.SourceFile)
                ClientCell.Controls.Add(webObj)
                MyManager.PreloadControl = True
            End If
        Else
            ' The cell is cleared only when a preloaded control may be in it. Otherwise this
            ' method never filled it.
            If MyManager.PreloadControl Then
                ClientCell.Controls.Clear()
                MyManager.PreloadControl = False
            End If
        End If

    End Sub

    Private Function LoadUserControl(ByVal sPath As String) As UserControl
        Dim uc As UserControl = CType(Page.LoadControl(sPath), UserControl)
        ' The same suffix is appended every time, so the control gets the same ID whether
        ' PreRender or a later Load adds it. ASP.NET matches view state and postbacks by that ID.
        ' An ID that is still Nothing becomes just the suffix.
        If Not (uc Is Nothing) Then uc.ID = uc.ID & "_pnlContent"
        Return uc
    End Function

    Protected Overrides Sub OnRenderPanel(ByVal writer As HtmlTextWriter)
        Dim args As New XsltArgumentList
        Dim po As PostbackRefProvider = New PostbackRefProvider(MyManager)
        ' XSLT templates can call the PostbackRefProvider's methods under this namespace to build
        ' postback script for their links.
        args.AddExtensionObject("urn:templateHelper", po)

        Dim dc As BaseDoc = MyManager.CurrentDoc
        Select Case dc.DocType

            Case BaseDoc.ENUM_DOC_TYPE.WEB_CONTROL
            ' this has already been rendered in OnLoad() event

            Case BaseDoc.ENUM_DOC_TYPE.XML_DOCUMENT
                dc.Load()
                ' The document must implement IDocumentWithTemplate, or the cast throws. Load runs
                ' first so the transform sees the loaded content.
                GenericRendering.TransformAndRender(dc, CType(dc, IDocumentWithTemplate).TemplateFile, args, writer)

            Case BaseDoc.ENUM_DOC_TYPE.ITEM_LIST_DOCUMENT
                Dim sUID As String = MyManager.CurrentElementUID
                If sUID = String.Empty Then   ' display the entire page
                    Dim d2r As Data2Render
                    d2r = GetData2Render(CType(dc, ItemListDoc))
                    RenderData(d2r, writer)
                Else    ' display a single item within the page
                    Dim xnResult As XmlNode
                    xnResult = dc.GetElement(sUID)
                    If xnResult Is Nothing Then
                        ' A UID that matches no element is cleared, so this request and later ones
                        ' fall back to showing the whole list instead of failing.
                        MyManager.CurrentElementUID = String.Empty
                        Dim d2r As Data2Render = GetData2Render(CType(dc, ItemListDoc))
                        RenderData(d2r, writer)
                    Else
                        Dim xdoc As New XmlDocument
                        ' The item's outer XML becomes the root of a document of its own, so the
                        ' item template matches it as the root element.
                        xdoc.LoadXml("<?xml version='1.0' encoding='utf-8'?>" & xnResult.OuterXml)
                        ' Create Return Path for detail item
                        Dim nodeReturn As XmlAttribute = xdoc.CreateAttribute("returnPath")
                        ' Put on that root so the item template can link back to the list, using
                        ' an address built from the document label.
                        nodeReturn.Value = UtilityFunctions.CreateVPAddress(dc.Label)
                        xdoc.DocumentElement.Attributes.Append(nodeReturn)

                        ' A single item uses ItemTemplate, while whole-list rows use the
                        ' TemplateFile carried in Data2Render.
                        GenericRendering.TransformAndRender(xdoc, CType(dc, ItemListDoc).ItemTemplate, args, writer)
                    End If
                End If

            Case BaseDoc.ENUM_DOC_TYPE.HTML_DOCUMENT
                GenericRendering.RenderHTML(dc.SourceFile, writer)

        End Select

    End Sub

    ''' <summary>
    ''' Loads the list and groups the current page's items into row documents of ItemsInRow items
    ''' each, each row wrapped in an items root and added to the Data2Render in order. Data2Render
    ''' supplies the page's index range. For example, with ItemsInRow 3 and seven items on the page,
    ''' the rows hold 3, 3 and 1 items; the last row is flushed after the loop. An ItemsInRow of
    ''' zero or less gives one item per row.
    ''' </summary>
    Public Function GetData2Render(ByVal dc As ItemListDoc) As Data2Render
        Dim sXml As String

        ' A Nothing document yields Nothing, which makes RenderData fall back to the base panel's
        ' rendering.
        If dc Is Nothing Then Return Nothing

        dc.Load()
        Dim d2r As New Data2Render( _
            dc.DocumentElement.ChildNodes.Count, MyManager.CurrentPage, _
            dc.RowsPerPage, dc.TemplateFile, dc.ItemsInRow)
        Dim i As Integer = 0
        sXml = String.Empty
        Dim j As Integer
        For j = d2r.CurrentLowIdx To d2r.CurrentHighIdx
            Dim nodeResult As XmlNode = dc.DocumentElement.ChildNodes(j)
            i = i + 1
            sXml = sXml & nodeResult.OuterXml
            If i >= d2r.ItemsInRow Then
                Dim xmlOut As New XmlDocument()
                sXml = "<?xml version='1.0' encoding='utf-8'?><items>" & sXml & "</items>"
                xmlOut.LoadXml(sXml)
                d2r.Add(xmlOut)
                sXml = String.Empty
                i = 0
            End If
        Next

        ' Flushes the last, partly filled row. An empty string means the items divided evenly, or
        ' the page had none, and no row is added.
        If sXml <> String.Empty Then
            Dim xmlOut As New XmlDocument()
            xmlOut.LoadXml("<?xml version='1.0' encoding='utf-8'?><items>" & sXml & "</items>")
            d2r.Add(xmlOut)
        End If

        Return d2r
    End Function

    ''' <summary>
    ''' Writes a paging bar above and below the rows only when there is more than one item and
    ''' RowsPerPage is positive. For example, TotalNoOfItems 1 or RowsPerPage 0 gives the rows with
    ''' no bar. The two bars get the suffixes 0 and 1 so their table IDs differ.
    ''' </summary>
    Public Sub RenderData(ByVal d2r As Data2Render, ByVal writer As HtmlTextWriter)

        If d2r Is Nothing Then
            MyBase.OnRenderPanel(writer)
            Return
        End If

        Dim args As New XsltArgumentList
        Dim po As PostbackRefProvider = New PostbackRefProvider(MyManager)
        args.AddExtensionObject("urn:templateHelper", po)

        Dim bDoPaging As Boolean = (d2r.TotalNoOfItems > 1 And d2r.RowsPerPage > 0)
        If bDoPaging Then
            Dim _tbl As Table = CreatePagingTable(d2r, po, "0")
            _tbl.RenderControl(writer)
        End If

        Dim xmlRow As XmlDocument
        For Each xmlRow In d2r
            GenericRendering.TransformAndRender(xmlRow, d2r.TemplateFile, args, writer)
        Next

        If bDoPaging Then
            Dim _tbl As Table = CreatePagingTable(d2r, po, "1")
            _tbl.RenderControl(writer)
        End If

    End Sub

    ''' <summary>
    ''' Always builds four equal cells (first, previous, next, last) and fills only those whose move
    ''' is possible, so the links keep their places. On page 0 the first two cells stay empty, and
    ''' on MaxPage the last two do. NEXT_PAGE and LAST_PAGE carry MaxPage as their parameter.
    ''' </summary>
    Private Function CreatePagingTable(ByVal d2r As Data2Render, ByVal o As PostbackRefProvider, ByVal tableUID As String) As Table
        Dim _tbl As New Table
        _tbl.ID = "_pagingTable_" & tableUID

        Dim _row As New TableRow

        Dim i As Integer
        For i = 0 To 3
            Dim _cell As New TableCell
            _cell.Width = Unit.Pixel(40)
            _cell.BorderColor = Color.Black
            _cell.BackColor = Color.AliceBlue
            _cell.ForeColor = Color.Blue
            _cell.BorderStyle = BorderStyle.Solid
            _cell.BorderWidth = Unit.Pixel(1)
            _cell.HorizontalAlign = HorizontalAlign.Center
            _cell.Font.Bold = False
            _cell.Font.Name = "Tahoma,Helvetica,Arial"
            _cell.Font.Size = FontUnit.Point(8)
            _row.Cells.Add(_cell)
        Next
        _tbl.Rows.Add(_row)

        Dim lnk As HyperLink
        If MyManager.CurrentPage > 0 Then
            lnk = New HyperLink()
            lnk.Text = "|<"
            lnk.Attributes.Add("onclick", o.getPostbackRef("FIRST_PAGE", "", String.Empty))
            lnk.Attributes.Add("style", "cursor: hand; color: blue;")
            _tbl.Rows(0).Cells(0).Controls.Add(lnk)

            lnk = New HyperLink()
            lnk.Text = "<<"
            lnk.Attributes.Add("onclick", o.getPostbackRef("PREV_PAGE", "", String.Empty))
            lnk.Attributes.Add("style", "cursor: hand; color: blue;")
            _tbl.Rows(0).Cells(1).Controls.Add(lnk)
        End If

        Dim maxPage As Integer = d2r.MaxPage
        If MyManager.CurrentPage < maxPage Then
            lnk = New HyperLink()
            lnk.Text = ">>"
            lnk.Attributes.Add("style", "cursor: hand; color: blue;")
            lnk.Attributes.Add("onclick", o.getPostbackRef("NEXT_PAGE", "", maxPage.ToString))
            _tbl.Rows(0).Cells(2).Controls.Add(lnk)

            lnk = New HyperLink()
            lnk.Text = ">|"
            lnk.Attributes.Add("style", "cursor: hand; color: blue;")
            lnk.Attributes.Add("onclick", o.getPostbackRef("LAST_PAGE", "", maxPage.ToString))
            _tbl.Rows(0).Cells(3).Controls.Add(lnk)

        End If

        Return _tbl
    End Function

    ''' <summary>
    ''' The base panel sees each command first; when it handles one, paging leaves it alone. Every
    ''' paging command is marked handled even if the page stays the same. For example, on page 2
    ''' with MaxPage 4, NEXT_PAGE gives 3 and LAST_PAGE gives 4.
    ''' </summary>
    Public Overrides Sub OnProcessCommand(ByVal cmd As String, ByVal target As String, ByVal params As String, ByRef bCancelBubble As Boolean)
        MyBase.OnProcessCommand(cmd, target, params, bCancelBubble)
        If bCancelBubble Then Return

        Select Case cmd
            Case "FIRST_PAGE"
                MyManager.CurrentPage = 0
                bCancelBubble = True

            Case "PREV_PAGE"
                If MyManager.CurrentPage > 0 Then MyManager.CurrentPage -= 1
                bCancelBubble = True

            Case "NEXT_PAGE"
                ' params is the MaxPage string the link carried; CInt turns it back into the upper
                ' bound, so NEXT_PAGE stops there.
                If MyManager.CurrentPage < CInt(params) Then MyManager.CurrentPage += 1
                bCancelBubble = True

            Case "LAST_PAGE"
                MyManager.CurrentPage = CInt(params)
                bCancelBubble = True

        End Select
    End Sub

End Class
