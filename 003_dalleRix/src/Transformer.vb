' Supplies four BasePanel controls that render parts of the page. Walker draws a three-cell row of
' back, center and forward images, and the outer two send NAV_BACKWARD and NAV_FORWARD postbacks.
' Transformer and SiteNavigator run an XSLT transform through GenericRendering, with a
' PostbackRefProvider registered under urn:templateHelper so that stylesheets can call it.
' StatusDisplay shows either a text set by the UPDATE_STATUS command or the current document's
' helpText. Icons and file names come from the panel's Options.
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Xml
Imports System.Xml.XPath
Imports System.Xml.Xsl

Public Class Walker
	Inherits BasePanel

	Public Sub New()
		MyBase.new()
	End Sub

    Public Overrides Sub AfterInitialize()
        ClientCell.VerticalAlign = VerticalAlign.Middle
    End Sub

    Protected Overrides Sub OnRenderPanel(ByVal writer As System.Web.UI.HtmlTextWriter)
        ' We must construct a table for the walker if we don't have a 
        ' static one where we can render to
        Dim t As System.Web.UI.WebControls.Table
        Dim r As System.Web.UI.WebControls.TableRow
        Dim c As Integer
        ' The command to send when the user clicks on FORWARD / BACKWARD
        Dim ppRef As PostbackRefProvider
        ' The images that we'll use for the walker
        Dim imgBack As String
        Dim imgCenter As String
        Dim imgForward As String

        ' The table is built anew on every render: one row of three centered cells for back,
        ' center and forward.
        t = New System.Web.UI.WebControls.Table
        t.BorderStyle = WebControls.BorderStyle.None
        t.BorderWidth = System.Web.UI.WebControls.Unit.Pixel(0)
        t.HorizontalAlign = System.Web.UI.WebControls.HorizontalAlign.Center
        ' Prefixing the panel's own ID keeps the table ID distinct when several walkers are on one
        ' page.
        t.ID = "_walker0_" & ID
        t.CellSpacing = 0
        t.CellPadding = 0
        t.Width = System.Web.UI.WebControls.Unit.Percentage(95)

        t.Rows.Add(New System.Web.UI.WebControls.TableRow)
        For c = 0 To 2
            t.Rows(0).Cells.Add(New System.Web.UI.WebControls.TableCell)
            With t.Rows(0).Cells(c)
                .HorizontalAlign = System.Web.UI.WebControls.HorizontalAlign.Center
            End With
        Next

        ppRef = New PostbackRefProvider(MyManager)

        ' Absent options leave the variables as Nothing, which VB string comparison treats as
        ' equal to String.Empty, so the checks below skip those images.
        If Options("iconBack") IsNot Nothing Then imgBack = Options("iconBack")
        If Options("iconCenter") IsNot Nothing Then imgCenter = Options("iconCenter")
        If Options("iconForward") IsNot Nothing Then imgForward = Options("iconForward")


        ' We have to construct the panel dynamically
        If imgBack <> String.Empty Then
            Dim img1 As New Image()
            img1.ImageUrl = imgBack
            img1.Style.Add("cursor", "hand")
            ' The click runs the client postback script for command NAV_BACKWARD with empty target
            ' and parameters.
            img1.Attributes.Add("onclick", ppRef.getPostbackRef("NAV_BACKWARD", "", ""))
            img1.Attributes.Add("title", "Previous page")
            t.Rows(0).Cells(0).Controls.Add(img1)
            t.Rows(0).Cells(0).HorizontalAlign = HorizontalAlign.Left
        End If

        'cell for center image (or spacer lable)
        If imgCenter = String.Empty Then
            Dim lbl As New Label
            lbl.Text = ""
            lbl.ForeColor = Drawing.Color.Gray
            t.Rows(0).Cells(1).Controls.Add(lbl)
        Else
            Dim img2 As New Image()
            img2.ImageUrl = imgCenter
            t.Rows(0).Cells(1).Controls.Add(img2)
            t.Rows(0).Cells(1).HorizontalAlign = HorizontalAlign.Center
        End If

        If imgForward <> String.Empty Then
            Dim img3 As New Image()
            img3.ImageUrl = imgForward
            img3.Style.Add("cursor", "hand")
            img3.Attributes.Add("onclick", ppRef.getPostbackRef("NAV_FORWARD", "", ""))
            img3.Attributes.Add("title", "Next page")
            t.Rows(0).Cells(2).Controls.Add(img3)
            t.Rows(0).Cells(2).HorizontalAlign = HorizontalAlign.Right
        End If

        ' Add the custom-constructed panel to the viewport
        ' and automatically render as HTML
        t.RenderControl(writer)
    End Sub

End Class

Public Class Transformer
    Inherits BasePanel

    Public Sub New()
        MyBase.New()
    End Sub

    ''' <summary>
    ''' The sourceFile and templateFile options are mapped to physical paths before the transform
    ''' runs.
    ''' </summary>
    Protected Overrides Sub OnRenderPanel(ByVal writer As System.Web.UI.HtmlTextWriter)
        ' Create an event sink to receive function calls from the stylesheet
        Dim xa As New XsltArgumentList
        Dim pp As New PostbackRefProvider(MyManager)
        Dim sSrc As String
        Dim sTmpl As String

        ' Public methods of the provider become callable from the stylesheet through any prefix
        ' bound to urn:templateHelper.
        xa.AddExtensionObject("urn:templateHelper", pp)

        ' Format the XML source file
        sSrc = MyManager.MapPath(Options("sourceFile"))
        sTmpl = MyManager.MapPath(Options("templateFile"))
        GenericRendering.TransformAndRender(sSrc, sTmpl, xa, writer)

    End Sub
End Class

Public Class StatusDisplay
    Inherits BasePanel

    Const TEXT_KEY As String = "TEXT_KEY"

    Private _text As String


    Public Sub New()
        MyBase.New()
    End Sub

    Public Property Text2Display() As String
        Get
            Return _text
        End Get
        Set(ByVal Value As String)
            _text = Value
        End Set
    End Property

    ''' <summary>
    ''' The text is reset on Load, so a non-empty value at OnPreRender comes from an UPDATE_STATUS
    ''' handled after Load.
    ''' </summary>
    Private Sub StatusDisplay_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Text2Display = String.Empty
    End Sub

    ''' <summary>
    ''' The base class handles the command first, and if it cancels bubbling this panel does
    ''' nothing. On UPDATE_STATUS, params becomes the text (Nothing formats as an empty string) and
    ''' bubbling stops.
    ''' </summary>
    Public Overrides Sub OnProcessCommand(ByVal cmd As String, ByVal target As String, ByVal params As String, ByRef bCancelBubble As Boolean)
        MyBase.OnProcessCommand(cmd, target, params, bCancelBubble)
        If bCancelBubble Then Exit Sub

        If cmd = "UPDATE_STATUS" Then
            Text2Display = String.Format("{0}", params)

            bCancelBubble = True
        End If

    End Sub

    Protected Overrides Sub OnPreRender(ByVal e As System.EventArgs)
        MyBase.OnPreRender(e)

        '*** Update Text2Display property with the help string as specified in the
        '*** help string attribute
        If MyManager.CurrentDoc Is Nothing Then
            Text2Display = String.Empty
        ElseIf Text2Display = String.Empty Then
            ' Unless UPDATE_STATUS set a text, the current document's node must carry a helpText
            ' attribute. The value is stored HTML-encoded and decoded here.
            Text2Display = HttpUtility.HtmlDecode(MyManager.CurrentDoc.MyXMLNode.Attributes("helpText").Value)
        End If

        ' The text is put both into ClientCell.Text and into a label inside a one-cell table added
        ' to ClientCell. Labels write their text unencoded, so markup in helpText takes effect.
        If Text2Display <> String.Empty Then
            'set the ClientCell's HTML
            Dim t As New Table
            t.BorderWidth = Unit.Pixel(0)
            t.BorderStyle = WebControls.BorderStyle.None
            t.CellPadding = 2
            t.CellSpacing = 2

            t.Rows.Add(New TableRow)
            t.Rows(0).Cells.Add(New TableCell)

            Dim lbl As New Label
            lbl.Text = Text2Display
            ClientCell.Text = Text2Display

            ClientCell.VerticalAlign = VerticalAlign.Top
            ClientCell.HorizontalAlign = HorizontalAlign.Left

            t.Rows(0).Cells(0).Controls.Add(lbl)
            ClientCell.Controls.Add(t)
        End If

    End Sub

End Class

Public Class SiteNavigator
    Inherits BasePanel

    Public Sub New()
        MyBase.New()
    End Sub

    ''' <summary>
    ''' Transforms the current book's XML node with that book's TemplateFile, so
    ''' MyManager.CurrentBook must be set before rendering.
    ''' </summary>
    Protected Overrides Sub OnRenderPanel(ByVal writer As System.Web.UI.HtmlTextWriter)
        Dim xa As New XsltArgumentList
        Dim pp As New PostbackRefProvider(MyManager)
        Dim currentBook As Book
        Dim sTmpl As String

        xa.AddExtensionObject("urn:templateHelper", pp)

        currentBook = MyManager.CurrentBook
        sTmpl = currentBook.TemplateFile
        GenericRendering.TransformAndRender(currentBook.MyXMLNode, sTmpl, xa, writer)
    End Sub

    ''' <summary>
    ''' Top-aligns the client cell, whereas Walker aligns its cell to the middle.
    ''' </summary>
    Public Overrides Sub AfterInitialize()
        ClientCell.VerticalAlign = VerticalAlign.Top
    End Sub


End Class
