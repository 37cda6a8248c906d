' Runs a search on DO_SEARCH and keeps its results in session as strings, which rendering parses
' back into SearchResult objects. A result's string form must therefore carry its label, score,
' sample and target. The results render as numbered links, each posting NAV with that result's
' target. CLEAR_SEARCH_RESULTS empties the list and hides the panel.
Imports System
Imports System.Collections
Imports System.Drawing
Imports System.Web.UI
Imports System.Web.UI.WebControls

Public Class SearchResults
	Inherits BasePanel

	Private Const MAX_ITEMS_TO_AUTOHIDE As Integer = 5
	Private Const MAX_ITEMS_TO_DISPLAY As Integer = 10
	Private Const SEARCH_RESULTS_KEY As String = "SEARCH_RESULTS_KEY"

	Public Property Results() As ArrayList
		Get
			Return CType(Page.Session(SEARCH_RESULTS_KEY), ArrayList)
		End Get
		Set(ByVal Value As ArrayList)
			Page.Session(SEARCH_RESULTS_KEY) = Value
		End Set
	End Property

	Public Overrides Sub OnProcessCommand(ByVal cmd As String, ByVal target As String, ByVal params As String, ByRef bCancelBubble As Boolean)
		MyBase.OnProcessCommand(cmd, target, params, bCancelBubble)
		If bCancelBubble Then Return

		If cmd = "DO_SEARCH" Then
			' A fresh list is stored first, and each Results call below reads that same list back
			' from session to fill it.
			Results = New ArrayList
			Dim arrSearchResults As ArrayList = (New SearchEngine(MyManager.Store)).GoSearch(target, params)
			Dim item As SearchResult
			For Each item In arrSearchResults
				Results.Add(item.ToString)
			Next
			IsVisible = True
			bCancelBubble = True
		ElseIf cmd = "CLEAR_SEARCH_RESULTS" Then
			If Results IsNot Nothing Then Results.Clear()
			IsVisible = False
			bCancelBubble = True
		End If
	End Sub

	Protected Overrides Sub OnRenderPanel(ByVal writer As HtmlTextWriter)
		' Before any search there is nothing to draw. An empty list shows the no-results message
		' instead.
		If Results Is Nothing Then Return

		Dim nIndx As Integer
		Dim _tbl As New Table
		_tbl.ID = "_tblsr_" & ID
		_tbl.CellPadding = 1
		_tbl.CellSpacing = 0
		_tbl.Width = Unit.Percentage(100)
		Dim po As New PostbackRefProvider(MyManager)

		If Results.Count > 0 Then
			Dim i As Integer
			For i = 0 To Results.Count - 1
				' The row and cell are added before the limit check, so with more than ten results
				' the table ends in one empty row after the tenth link.
				_tbl.Rows.Add(New TableRow) : nIndx = _tbl.Rows.Count - 1
				_tbl.Rows(nIndx).Cells.Add(New TableCell)
				If i = MAX_ITEMS_TO_DISPLAY Then
					Exit For
				End If

				Dim searchResult As String = CType(Results.Item(i), String)
				Dim objSearchResult As New SearchResult(searchResult)
				Dim _btn As New LinkButton
				_btn.Text = String.Format("{0}) [{1}] x{2}: {3}", (i + 1), objSearchResult.Label, objSearchResult.Score, objSearchResult.Sample)
				_btn.ForeColor = Color.Blue
				_btn.Font.Name = "Tahoma, Arial"
				_btn.Font.Size = FontUnit.Point(9)
				_btn.Style.Add("cursor", "hand")
				_btn.Attributes.Add("onclick", po.getPostbackRef("NAV", objSearchResult.Target, String.Empty))
				_tbl.Rows(nIndx).Cells(0).Controls.Add(_btn)
			Next
		Else
			Dim _lbl As New Label
			_lbl.Text = "No results found, please try again ..."
			_tbl.Rows.Add(New TableRow)
			_tbl.Rows(0).Cells.Add(New TableCell)
			_tbl.Rows(0).Cells(0).Controls.Add(_lbl)
		End If

		_tbl.RenderControl(writer)
	End Sub
End Class
