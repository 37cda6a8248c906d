' Draws a search bar and turns its postbacks into a search request. Pressing Enter in the text box
' and clicking Go both post SEARCH_CLICK. OnProcessCommand then reads the term and the chosen
' scope from the posted form. It passes them to the manager as DO_SEARCH, with the term as target
' and the scope as params, and then marks the original command handled.
Imports Microsoft.VisualBasic
Imports SharedLib
Imports System
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls

Public Class Search
  Inherits BasePanel

  Public Const SEARCH_ALL As String = "(All)"

  Public Overrides Sub OnProcessCommand(ByVal cmd As String, ByVal target As String, ByVal params As String, ByRef bCancelBubble As Boolean)
    MyBase.OnProcessCommand(cmd, target, params, bCancelBubble)
    If bCancelBubble Then Return

    If cmd = "SEARCH_CLICK" Then
      cmd = "DO_SEARCH"
      ' The form keys are the IDs given to the text box and drop-down in PreRender. If one side is
      ' renamed alone, the value read here is Nothing.
      target = Page.Request.Form("search_txtsearch1")
      params = Page.Request.Form("search_cbosearch1")
      MyManager.OnProcessCommand(cmd, target, params, bCancelBubble)
      bCancelBubble = True
    End If
  End Sub

  Private Sub Search_PreRender(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.PreRender
    If Not IsVisible Then Return

    Dim postBackURL As New PostbackRefProvider(MyManager)
    Dim _table0 As New Table
    _table0.ID = "_search_table0" & ID
    _table0.CellPadding = 0
    _table0.CellSpacing = 5
    _table0.HorizontalAlign = HorizontalAlign.Center
    _table0.Rows.Add(New TableRow)
    Dim i As Integer
    ' Five cells in order: the Find label, the text box, the In label, the drop-down and the Go
    ' button.
    For i = 0 To 4
      _table0.Rows(0).Cells.Add(New TableCell)
      _table0.Rows(0).Cells(i).HorizontalAlign = HorizontalAlign.Center
    Next

    Dim _cell As TableCell = _table0.Rows(0).Cells(0)
    Dim _txt As TextBox = New TextBox
    _txt.ID = "search_txtsearch1"
    _txt.AutoPostBack = False
    _txt.Width = Unit.Pixel(120)
    _txt.Attributes.Add("onkeypress", "if(event.keyCode==13){" + postBackURL.getPostbackRef("SEARCH_CLICK", "", String.Empty) + "};")
    Dim _dwn As DropDownList = New DropDownList
    _dwn.ID = "search_cbosearch1"
    Dim _lblFind As New Label
    _lblFind.Text = " Find: "
    _cell.Controls.Add(_lblFind)
    _cell = _table0.Rows(0).Cells(1)
    _cell.Controls.Add(_txt)

    _cell = _table0.Rows(0).Cells(2)
    Dim _lblIn As New Label
    _lblIn.Text = " In: "
    _cell.Controls.Add(_lblIn)
    _cell = _table0.Rows(0).Cells(3)
    _dwn.Items.Clear()
    ' (All) comes first, so it is the drop-down's default choice. The store's search setup items
    ' follow in their stored order.
    _dwn.Items.Add(SEARCH_ALL)
    Dim item As SearchSetupItem
    For Each item In MyManager.Store.SearchSetup
      _dwn.Items.Add(item.ItemName)
    Next
    _cell.Controls.Add(_dwn)
    _cell = _table0.Rows(0).Cells(4)
    Dim _btn As New Button
    _btn.ID = "btnSearch1"
    _btn.CssClass = "searchGoButton"
    _btn.Text = "Go"
    _btn.Attributes.Add("onClick", postBackURL.getPostbackRef("SEARCH_CLICK", "", String.Empty))
    _cell.Controls.Add(_btn)
    ClientCell.Controls.Add(_table0)

  End Sub

End Class
