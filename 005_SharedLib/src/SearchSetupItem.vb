''' <summary>
''' Holds one search setup entry (an integer UID, a name and a search expression) as read/write
''' properties, and can copy itself through ICloneable.
''' </summary>
Public Class SearchSetupItem
    Implements System.ICloneable

    Private _uid As Integer
    Public Property UID() As Integer
        Get
            Return Me._uid
        End Get
        Set(ByVal Value As Integer)
            Me._uid = Value
        End Set
    End Property

    Private _itemName As String
    Public Property ItemName() As String
        Get
            Return Me._itemName
        End Get
        Set(ByVal Value As String)
            Me._itemName = Value
        End Set
    End Property

    Private _searchExpression As String
    Public Property SearchExpression() As String
        Get
            Return Me._searchExpression
        End Get
        Set(ByVal Value As String)
            Me._searchExpression = Value
        End Set
    End Property

    ''' <summary>
    ''' Leaves UID at 0, and ItemName and SearchExpression as Nothing, until the properties are set.
    ''' </summary>
    Public Sub New()

    End Sub

    Public Sub New(ByVal uid As Integer, ByVal itmName As String, ByVal expr As String)
        Me._uid = uid
        Me._itemName = itmName
        Me._searchExpression = expr
    End Sub

    ''' <summary>
    ''' Makes a new item with the same UID, name and expression.
    ''' </summary>
    Public Function Clone() As Object Implements System.ICloneable.Clone
        ' .NET strings are immutable, so the copy can share the same string references and still
        ' be independent: setting a property on one item never changes the other.
        Return New SearchSetupItem(Me._uid, Me._itemName, Me._searchExpression)
    End Function
End Class
