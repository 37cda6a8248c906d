''' <summary>
''' Holds an ordered, index-addressable list of name/value string pairs and lets callers look one up
''' by name or copy the whole set. Clone gives the new collection new pair objects, so renaming or
''' revaluing a pair in the copy leaves the original's pairs unchanged.
''' </summary>
Public Class PanelOptionsCollection
  Inherits System.Collections.CollectionBase
  Implements ICloneable

  Public Sub Add(ByVal po As PanelOption)
    List.Add(po)
  End Sub

  Public Default Property Item(ByVal idx As Integer) As PanelOption
    Get
      Return CType(List(idx), PanelOption)
    End Get
    Set(ByVal Value As PanelOption)
      List(idx) = Value
    End Set
  End Property

  ''' <summary>
  ''' Scans in insertion order with an exact, case-sensitive match, so with duplicate names the
  ''' first one wins; returns Nothing when no name matches.
  ''' </summary>
  Public Function Find(ByVal name As String) As PanelOption
    For Each po As PanelOption In List
      If po.Name = name Then
        Return po
      End If
    Next
    Return Nothing
  End Function

  Public Function Clone() As Object Implements System.ICloneable.Clone
    Dim pals As New PanelOptionsCollection
    For Each po As PanelOption In List
      pals.Add(CType(po.Clone, PanelOption))
    Next
    Return pals
  End Function

End Class


Public Class PanelOption
  Implements ICloneable

  Private _name As String
  Private _value As String

  Public Property Name() As String
    Get
      Return _name
    End Get
    Set(ByVal Value As String)
      _name = Value
    End Set
  End Property

  Public Property Value() As String
    Get
      Return _value
    End Get
    Set(ByVal Value As String)
      _value = Value
    End Set
  End Property

  Public Sub New()

  End Sub

  Public Sub New(ByVal nm As String, ByVal val As String)
    _name = nm
    _value = val
  End Sub

  ''' <summary>
  ''' The new pair gets the same name and value strings, so it is independent of this one.
  ''' </summary>
  Public Function Clone() As Object Implements ICloneable.Clone
    Return New PanelOption(Name, Value)
  End Function

End Class
