' Rebuilds a centred row of cells on every PreRender, one cell for each dockable panel other than
' itself, in the order of the manager's panel list. A hidden panel's cell holds its icon, which
' posts SHOW_PANEL with that panel's ID as the target. A visible panel's cell stays empty.
Imports System
Imports System.Drawing
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.HtmlControls
Imports System.Web.UI.WebControls
Imports SharedLib

Public Class PanelCommander
  Inherits BasePanel

  Private Sub PanelCommander_PreRender(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.PreRender
    Dim po As PostbackRefProvider = New PostbackRefProvider(MyManager)
    Dim _tbl As New Table
    _tbl.CellPadding = 0
    _tbl.CellSpacing = 1
    _tbl.BorderWidth = Unit.Pixel(0)
    _tbl.BorderStyle = BorderStyle.None
    _tbl.HorizontalAlign = HorizontalAlign.Center
    Dim _row As New TableRow
    _tbl.Rows.Add(_row)
    Dim panel As BasePanel
    For Each panel In MyManager.Panels
      If panel Is Me Then Continue For
      If Not panel.IsDockable Then Continue For

      Dim _cell As New TableCell
      _row.Cells.Add(_cell)
      Dim sBack As String = Options("innerTableBackgroundColor")
      ' Without the innerTableBackgroundColor option the cells are WhiteSmoke; otherwise the
      ' option's value is read as a color name.
      If sBack = String.Empty Then
        _cell.BackColor = Color.WhiteSmoke
      Else
        _cell.BackColor = Color.FromName(sBack)
      End If
      _cell.HorizontalAlign = HorizontalAlign.Center
      If Not panel.IsVisible Then
        Dim _img As New HtmlImage
        _img.Attributes.Add("onclick", po.getPostbackRef("SHOW_PANEL", panel.ID, String.Empty))
        _img.Attributes.Add("title", "Display " & panel.Name)
        _img.Style.Add("cursor", "hand")
        _img.Src = panel.IconFile
        _cell.Controls.Add(_img)
      End If
    Next

    ClientCell.Controls.Add(_tbl)

  End Sub

End Class
