' Typed collection of AcceptListItem entries held in the base list. Entries are looked up either
' by position or by the item type they describe.
Option Strict On

Public Class AcceptList
  Inherits System.Collections.CollectionBase

  Public Sub Add(ByVal ali As AcceptListItem)
    MyBase.List.Add(ali)
  End Sub

  Public Sub AddRange(ByVal aali() As AcceptListItem)
    Dim ali As AcceptListItem
    For Each ali In aali
      MyBase.List.Add(ali)
    Next
  End Sub

  Public Function Item(ByVal idx As Integer) As AcceptListItem
    Return CType(MyBase.List.Item(idx), AcceptListItem)
  End Function

  ''' <summary>
  ''' Linear search that returns the first entry whose ItemType equals tp exactly, so a subclass
  ''' does not match. Returns Nothing when no entry matches.
  ''' </summary>
  Public Function Item(ByVal tp As System.Type) As AcceptListItem
    Dim ali As AcceptListItem
    For Each ali In MyBase.List
      If ali.ItemType.Equals(tp) Then
        Return ali
      End If
    Next
    Return Nothing
  End Function
End Class
