' Renders XML through XSLT stylesheets, or copies raw HTML files, into ASP.NET output, and holds a
' paged list of XML documents. The file-path overload of TransformAndRender loads the XML and
' passes it to the navigable overload, which writes straight into an HtmlTextWriter. The
' XmlDocument overload returns the output as a string instead. Data2Render's index properties use
' the item total given to its constructor, not the count of stored documents.
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Xml
Imports System.Xml.XPath
Imports System.Xml.Xsl
Imports System.IO


Public Class GenericRendering

    ''' <summary>
    ''' Only the XML load is guarded. A bad path or malformed file writes a red DIV with the
    ''' exception source, message and stack trace into the page and returns False. Stylesheet and
    ''' transform errors from the next overload propagate to the caller.
    ''' </summary>
    Public Shared Function TransformAndRender(ByVal xmlFile As String, ByVal xsltFile As String, _
                    ByVal args As System.Xml.Xsl.XsltArgumentList, ByRef writer As System.Web.UI.HtmlTextWriter) As Boolean
        Dim xPathDoc As XPathDocument
        Try
            xPathDoc = New XPathDocument(xmlFile)
        Catch er As Exception
            writer.Write("<DIV style='color:red; background-color:white'>" + er.Source + " <BR/> " + er.Message + " <BR/> " + er.StackTrace + "</DIV>")
            Return False
        End Try
        Return TransformAndRender(xPathDoc, xsltFile, args, writer)
    End Function

    ''' <summary>
    ''' Loads the stylesheet from its path on every call. It returns True whenever no exception is
    ''' thrown, so False can only come from the file-path overload.
    ''' </summary>
    Public Shared Function TransformAndRender(ByVal xPathNav As IXPathNavigable, ByVal xsltFile As String, _
                    ByVal args As System.Xml.Xsl.XsltArgumentList, ByRef writer As System.Web.UI.HtmlTextWriter) As Boolean
        Dim xslTrans As New XslTransform()

        xslTrans.Load(xsltFile)
        xslTrans.Transform(xPathNav, args, writer)
        Return True
    End Function

    Public Shared Function TransformAndRender(ByVal xdoc As XmlDocument, ByVal xsltFile As String, _
                    ByVal args As System.Xml.Xsl.XsltArgumentList) As String
        Dim xslTrans As New XslTransform()

        xslTrans.Load(xsltFile)
        Dim memStream As New MemoryStream
        ' A Nothing resolver means the transform resolves no external resources while it runs,
        ' such as document() calls.
        xslTrans.Transform(xdoc, args, memStream, Nothing)
        ' Transform leaves the stream at its end, so without this rewind ReadToEnd would return an
        ' empty string.
        memStream.Position = 0
        Dim sr As New StreamReader(memStream)
        sr.BaseStream.Position = 0

        Return sr.ReadToEnd
    End Function

    ''' <summary>
    ''' Writes the file's text into the page unchanged, with no encoding, so the file must already
    ''' hold the intended markup.
    ''' </summary>
    Public Shared Function RenderHTML(ByVal srcFile As String, ByRef writer As System.Web.UI.HtmlTextWriter) As Boolean
        Dim sr As New StreamReader(srcFile)
        sr.BaseStream.Position = 0
        Dim retStr As String = sr.ReadToEnd
        writer.Write(retStr)
        sr.Close()
        Return True
    End Function

End Class

''' <summary>
''' Paging math where one page holds RowsPerPage * ItemsInRow items. Both must be positive, or
''' MaxPage throws DivideByZeroException. Example: 23 items with 4 and 3 gives a page size of 12
''' and MaxPage 1. Page 1 covers indexes 12 to 22.
''' </summary>
Public Class Data2Render
    Inherits CollectionBase

    Private _totalNoOfItems As Integer
    Public RowsPerPage As Integer

    Public ReadOnly Property TotalNoOfItems() As Integer
        Get
            Return _totalNoOfItems
        End Get
    End Property

    Private _itemsInRow As Integer
    Private _currentPage As Integer
    Public TemplateFile As String

    Public ReadOnly Property ItemsInRow() As Integer
        Get
            Return _itemsInRow
        End Get
    End Property

    Public ReadOnly Property MaxRow() As Integer
        Get
            ' Divides by RowsPerPage alone, not by the page size. For example, 23 items with 4
            ' rows per page give 5.
            Return _totalNoOfItems \ RowsPerPage
        End Get
    End Property

    Public ReadOnly Property MaxPage() As Integer
        Get
            If _totalNoOfItems < (RowsPerPage * ItemsInRow) Then Return 0
            Dim rw As Integer = _totalNoOfItems \ (RowsPerPage * ItemsInRow)
            ' Without this, an exact multiple would count an empty trailing page. For example, 24
            ' items with a page size of 12 give rw 2, so the last page is 1.
            If (_totalNoOfItems Mod (RowsPerPage * ItemsInRow)) = 0 Then
                Return rw - 1
            Else
                Return rw
            End If

        End Get
    End Property

    Public ReadOnly Property CurrentLowIdx() As Integer
        Get
            Return _currentPage * RowsPerPage * ItemsInRow
        End Get
    End Property

    Public ReadOnly Property CurrentHighIdx() As Integer
        Get
            Dim highIdx As Integer = (RowsPerPage * _itemsInRow) + CurrentLowIdx - 1
            ' With zero items this returns -1. A page beyond MaxPage gives a low index above the
            ' high one: page 3 of 23 items with 4 and 3 gives 36 and 22.
            If highIdx >= _totalNoOfItems Then highIdx = _totalNoOfItems - 1
            Return highIdx
        End Get
    End Property

    Public Sub New(ByVal totNoOfItems As Integer, ByVal currPage As Integer, _
                    ByVal rwsPerPage As Integer, ByVal tmplFile As String, ByVal itmsRow As Integer)
        _itemsInRow = itmsRow
        _totalNoOfItems = totNoOfItems
        _currentPage = currPage
        Me.RowsPerPage = rwsPerPage
        Me.TemplateFile = tmplFile
    End Sub

    Public Sub Add(ByVal xdoc As System.Xml.XmlDocument)
        List.Add(xdoc)
    End Sub

    Public Function Item(ByVal idx As Integer) As System.Xml.XmlDocument
        Return CType(List(idx), System.Xml.XmlDocument)
    End Function
End Class
