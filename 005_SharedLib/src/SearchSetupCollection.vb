Public Class SearchSetupCollection
    Inherits System.Collections.CollectionBase
    Implements System.ICloneable

    Public Sub Add(ByVal si As SearchSetupItem)
        MyBase.List.Add(si)
    End Sub

    Default Public Property Item(ByVal idx As Integer) As SearchSetupItem
        Get
            Return CType(MyBase.List(idx), SearchSetupItem)
        End Get
        Set(ByVal Value As SearchSetupItem)
            MyBase.List(idx) = Value
        End Set
    End Property

    ''' <summary>Find item in collection by the Tab Label</summary>
    ''' <param name="sName">Tab Label</param>
    ''' <returns>If not found, returns nothing</returns>
    Public Function FindByName(ByVal sName As String) As SearchSetupItem
        ' Returns the first item whose name matches exactly.
        For Each item As SearchSetupItem In MyBase.List
            If item.ItemName = sName Then
                Return item
            End If
        Next
        Return Nothing
    End Function

    ''' <summary>Find item in collection by the UID</summary>
    ''' <param name="sUID">UID</param>
    ''' <returns>If not found, returns nothing</returns>
    Public Function FindByUID(ByVal sUID As String) As SearchSetupItem
        For Each item As SearchSetupItem In MyBase.List
            If item.UID.ToString = sUID Then
                Return item
            End If
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' A deep copy: each item is cloned, so editing items in the copy leaves this collection alone.
    ''' </summary>
    Public Function Clone() As Object Implements System.ICloneable.Clone
        Dim ssColl As New SearchSetupCollection
        For Each ssi As SearchSetupItem In Me.List
            ssColl.Add(CType(ssi.Clone(), SearchSetupItem))
        Next

        Return ssColl
    End Function
End Class
