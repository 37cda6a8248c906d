''' <summary>
''' A Windows Forms context menu subclass that declares the item kinds add, delete, copy, paste, cut
''' and properties.
''' </summary>
Public Class StoreContextMenu
  Inherits System.Windows.Forms.ContextMenu
  Public Enum MENU_ITEMS
    ITEM_ADD
    ITEM_DELETE
    ITEM_COPY
    ITEM_PASTE
    ITEM_CUT
    ITEM_PROPERTIES
  End Enum

  Public Sub DisableItems(ByVal arr() As MENU_ITEMS)
  End Sub

  Private Sub StoreContextMenu_Popup(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Popup

  End Sub

End Class
