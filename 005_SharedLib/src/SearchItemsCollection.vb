''' <summary>
''' Stores integer UIDs in a typed list built on CollectionBase, with lookup and whole-set copying.
''' </summary>
Public Class SearchItemsCollection
    Inherits System.Collections.CollectionBase
    Implements System.ICloneable

    Public Sub Add(ByVal uid As Integer)
        MyBase.List.Add(uid)
    End Sub

    Default Public Property Item(ByVal idx As Integer) As Integer
        Get
            Return CInt(MyBase.List(idx))
        End Get
        Set(ByVal Value As Integer)
            MyBase.List(idx) = Value
        End Set
    End Property


    ''' <summary>Find item in collection by the UID</summary>
    ''' <param name="key">UID</param>
    ''' <returns>If not found, return -1</returns>
    Public Function Find(ByVal key As Integer) As Integer
        ' Returns the matching value itself, not its position, so the result only tells whether
        ' key is present; looking up -1 returns -1 either way.
        For Each element As Integer In MyBase.List
            If element = key Then
                Return element
            End If
        Next
        Return -1
    End Function


    ''' <summary>
    ''' Integers are copied by value, so the clone shares no state with the source.
    ''' </summary>
    Public Function Clone() As Object Implements System.ICloneable.Clone
        Dim ssColl As New SearchItemsCollection
        Dim iUID As Integer
        For Each iUID In Me.List
            ssColl.Add(iUID)
        Next

        Return ssColl
    End Function
End Class
