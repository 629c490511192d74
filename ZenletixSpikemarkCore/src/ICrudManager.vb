''' <summary>
''' Generic create, read, update and delete keyed by a string identifier, reporting success as
''' Boolean, with explicit save to and load from a backing source.
''' </summary>
Public Interface ICrudManager(Of ManagedType)
    Function GetItemByName(identifier As String) As ManagedType
    Function AddItem(item As ManagedType) As Boolean
    Function RemoveItemByName(identifier As String) As Boolean
    Function UpdateItem(item As ManagedType) As Boolean
    Function ItemExists(identifier As String) As Boolean

    Sub SaveToSource()
    Sub LoadFromSource()

End Interface
