' Pairs an accepted item type with the minimum and maximum counts given to the constructor.
Option Strict On

Public Class AcceptListItem
  Public ItemType As System.Type
  Public OccursMin As Integer
  Public OccursMax As Integer
  Public Sub New(ByVal tp As System.Type, ByVal omin As Integer, ByVal omax As Integer)
    ItemType = tp
    OccursMin = omin
    OccursMax = omax
  End Sub
End Class
