' Tree element for the table of contents tag. It must hold at least one TOCItem and refuses
' deletion from the tree.
Option Strict On
Option Explicit On

Public Class TOCItemsCollection
  Inherits BaseElement

  Public Const TAG_NAME As String = "toc"
  Public Const MAX_ITEMS As Integer = Integer.MaxValue

  Private _uid As String

#Region "Constructor(s)"

  Sub New()
    ImageIndex = 1
    SelectedImageIndex = 2
    TagName = TAG_NAME
    Text = "Menu Items"
    IsEditMenuNeeded = True
    ' At least one TOCItem, with no practical upper limit.
    MyAcceptList.Add(New AcceptListItem(GetType(TOCItem), 1, MAX_ITEMS))
  End Sub

#End Region

#Region "Method(s)"

  Public Overrides Sub DeleteFromTree()
    MsgBox("This item is required and cannot be deleted.")

  End Sub

#End Region

End Class
