''' <summary>
''' Keeps a shopping-cart list of CartItem entries keyed by ItemUID: Add merges a repeated UID into
''' the existing entry, Find looks entries up by UID, and Total sums price times quantity.
''' Quantities stay non-negative through the ItemQty setter, but the five-argument constructor
''' stores them as given.
''' </summary>
Public Class CartItemsCollection
    Inherits CollectionBase

    Public Const CART_ITEMS_KEY As String = "CART_ITEMS_KEY"

    'constructor
    Public Sub New()
        MyBase.New()
    End Sub

    ''' <summary>
    ''' Merging example: an entry "A" with quantity 2 plus a new "A" with quantity 3 leaves one
    ''' entry with quantity 5; the passed object is not stored.
    ''' </summary>
    Public Sub Add(ByVal si As CartItem)
        Dim myFound As CartItem = Find(si.ItemUID)

        If myFound Is Nothing Then
            List.Add(si)
        Else
            myFound.ItemQty += si.ItemQty
        End If
    End Sub

	''' <summary>
	''' Assigning through this indexer replaces the entry directly, without the UID merge that Add
	''' does.
	''' </summary>
	Default Property Item(ByVal idx As Integer) As CartItem
		Get
			Return CType(List(idx), CartItem)
		End Get
		Set(ByVal Value As CartItem)
			List(idx) = Value
		End Set
	End Property

    ''' <summary>
    ''' Linear scan returning the first entry with that UID, or Nothing.
    ''' </summary>
    Public Function Find(ByVal keyUID As String) As CartItem
        Dim si As CartItem

        For Each si In list
            If si.ItemUID = keyUID Then
                Return si
            End If
        Next
        'not found
        Return Nothing
    End Function

    ''' <summary>
    ''' Items with a price of zero or less are skipped; e.g. 2 x 3.50 plus 1 x -1.00 gives 7.00.
    ''' </summary>
    Public ReadOnly Property Total() As Double
        Get
            Dim dTotal As Double = 0.0
            Dim mySI As CartItem

            For Each mySI In List
                If mySI.ItemPrice > 0 Then
                    dTotal += mySI.ItemPrice * mySI.ItemQty
                End If
            Next

            ' A negative quantity stored by the constructor could make the sum negative; such a
            ' result is reported as 0.
            If dTotal < 0 Then dTotal = 0
            Return dTotal
        End Get
    End Property
End Class

Public Class CartItem
    Private _itemUID As String
    Private _itemName As String
    Private _itemQty As Integer
    Private _itemPrice As Double
    Private _cmdTarget As String

    Public Property ItemUID() As String
        Get
            Return _itemUID
        End Get
        Set(ByVal Value As String)
            _itemUID = Value
        End Set
    End Property

    Public Property ItemName() As String
        Get
            Return _itemName
        End Get
        Set(ByVal Value As String)
            _itemName = Value
        End Set
    End Property

    Public Property ItemQty() As Integer
        Get
            Return _itemQty
        End Get
        Set(ByVal Value As Integer)
            ' A negative quantity is stored as its absolute value, so -3 becomes 3.
            If Value < 0 Then Value = Math.Abs(Value)
            _itemQty = Value
        End Set
    End Property

    Public Property ItemPrice() As Double
        Get
            Return _itemPrice
        End Get
        Set(ByVal Value As Double)
            _itemPrice = Value
        End Set
    End Property

    Public Property CmdTarget() As String
        Get
            Return _cmdTarget
        End Get
        Set(ByVal Value As String)
            _cmdTarget = Value
        End Set
    End Property

    Public Sub New()
        MyBase.New()
    End Sub

    Public Sub New(ByVal itmUID As String, _
                   ByVal itmName As String, _
                   ByVal itmQty As Integer, _
                   ByVal itmPrice As Double, _
                   ByVal cmdTargt As String)

        _itemUID = itmUID
        _itemName = itmName
        ' Stored directly, so the sign handling in the ItemQty setter does not apply here.
        _itemQty = itmQty
        _itemPrice = itmPrice
        _cmdTarget = cmdTargt

    End Sub
End Class
