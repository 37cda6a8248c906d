''' <summary>
''' The store form: the project's Store tree (the BaseElement nodes themselves) with its
''' context menu, and a property grid on the selected node. ImageList1 holds the tree icons.
''' </summary>
Public Class Form_Store
  Inherits System.Windows.Forms.Form

  Private Const BUILT_IN_ICONS As Integer = 17

  Friend ImageList1 As New ImageList
  Friend WithEvents TreeView1 As New TreeView
  Friend WithEvents PropertyGrid1 As New PropertyGrid
  Friend ContextMenu1 As New StoreContextMenu

  Public Sub New()
    MyBase.New()
    For i As Integer = 1 To BUILT_IN_ICONS
      ImageList1.Images.Add(New Bitmap(16, 16))
    Next
    TreeView1.ImageList = ImageList1
    TreeView1.HideSelection = False
    TreeView1.Dock = DockStyle.Left
    TreeView1.Width = 360
    PropertyGrid1.Dock = DockStyle.Fill
    Controls.Add(PropertyGrid1)
    Controls.Add(TreeView1)
  End Sub

  Friend Sub ShowStore(ByVal st As Store)
    TreeView1.Nodes.Clear()
    TreeView1.Nodes.Add(st)
    st.ExpandAll()
    TreeView1.SelectedNode = st
  End Sub

  Private Sub TreeView1_AfterSelect(ByVal sender As Object, ByVal e As TreeViewEventArgs) Handles TreeView1.AfterSelect
    PropertyGrid1.SelectedObject = e.Node
  End Sub

  ''' <summary>
  ''' A right click selects the node under the mouse and shows the menu that node builds.
  ''' </summary>
  Private Sub TreeView1_MouseUp(ByVal sender As Object, ByVal e As MouseEventArgs) Handles TreeView1.MouseUp
    If e.Button <> MouseButtons.Right Then Return
    Dim be As BaseElement = TryCast(TreeView1.GetNodeAt(e.X, e.Y), BaseElement)
    If be Is Nothing Then Return
    TreeView1.SelectedNode = be
    ShowContextMenu(be, e.Location)
  End Sub

  Friend Sub ShowContextMenu(ByVal be As BaseElement, ByVal pt As Point)
    Dim cm As ContextMenu = ContextMenu1
    be.UpdateContextMenu(cm)
    ContextMenu1.Show(TreeView1, pt)
  End Sub

  Private Sub PropertyGrid1_PropertyValueChanged(ByVal s As Object, ByVal e As PropertyValueChangedEventArgs) Handles PropertyGrid1.PropertyValueChanged
    Dim be As BaseElement = TryCast(PropertyGrid1.SelectedObject, BaseElement)
    If be IsNot Nothing Then be.MyStore.MyProject.IsDirty = True
    TreeView1.Refresh()
  End Sub

End Class
