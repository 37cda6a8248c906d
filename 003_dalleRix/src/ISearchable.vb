Imports System
Imports SharedLib

''' <summary> Interface for tagging panels as "searchable" </summary>
''' <remarks> Not sure what else we will ever need to do with them...
''' so all we want to see here is a collection of SearchItems and 
''' some way to Get/Set it. Notice, that the same interface is expected to be 
''' implemented on all searchable panels, no matter if they are the doch or win type. 
''' </remarks>
Public Interface ISearchable
    ''' <summary> Consumer property that should not be used </summary>
    Property SearchItems() As SearchItemsCollection
End Interface
