''' <summary>
''' Lets an object expose its search UIDs as a settable collection.
''' </summary>
Public Interface ISearchable
    Property SearchItems() As SearchItemsCollection
End Interface
