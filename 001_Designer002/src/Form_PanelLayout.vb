''' <summary>
''' Edits a PanelLayout in place in a property grid.
''' </summary>
Public Class Form_PanelLayout
  Inherits System.Windows.Forms.Form

  Friend PropertyGrid1 As New PropertyGrid
  Friend btnOK As New Button
  Private _panelLayout As PanelLayout

  Public Sub New()
    MyBase.New()
    Text = "Panel Layout"
    ClientSize = New Size(400, 420)
    btnOK.Text = "OK"
    btnOK.DialogResult = DialogResult.OK
    btnOK.Dock = DockStyle.Bottom
    PropertyGrid1.Dock = DockStyle.Fill
    Controls.Add(PropertyGrid1)
    Controls.Add(btnOK)
    AcceptButton = btnOK
  End Sub

  Public Property MyPanelLayout() As PanelLayout
    Get
      Return _panelLayout
    End Get
    Set(ByVal Value As PanelLayout)
      ' The grid edits the given object itself, so changes reach the caller's PanelLayout before
      ' OK is pressed. There is no Cancel button to undo them.
      _panelLayout = Value
      PropertyGrid1.SelectedObject = Value
    End Set
  End Property

End Class
