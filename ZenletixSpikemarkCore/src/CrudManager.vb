Imports System.IO
Imports ZENLETIX.DataStructures

''' <summary>
''' Provides data persistence methods for an object.
''' </summary>
Public Class CrudManager(Of ManagedType As Identifiable)
    Implements ICrudManager(Of ManagedType)

    Public Sub New(filePath As String)
        Items = New ObservableDictionary(Of String, ManagedType)
        Me.FilePath = filePath
        Dim directoryPath As String = Path.GetDirectoryName(filePath)
        If Not String.IsNullOrEmpty(directoryPath) AndAlso Not Directory.Exists(directoryPath) Then Directory.CreateDirectory(directoryPath)
        LoadFromSource()
    End Sub

    Public Property Items As ObservableDictionary(Of String, ManagedType)
    Public Property FilePath As String

    ''' <summary>
    ''' Persists the object to the data store.
    ''' </summary>
    Public Overridable Sub SaveToSource() Implements ICrudManager(Of ManagedType).SaveToSource
        FileUtilities.SerializeObjectToFile(FilePath, Items.Values.ToList())
    End Sub

    ''' <summary>
    ''' Loads the object from the data store.
    ''' </summary>
    Public Overridable Sub LoadFromSource() Implements ICrudManager(Of ManagedType).LoadFromSource
        If Not File.Exists(FilePath) Then Return

        Dim itemList As List(Of ManagedType) = FileUtilities.DeserializeObjectFromFile(Of List(Of ManagedType))(FilePath)
        Items.Clear()
        For Each i As ManagedType In itemList
            Items.Add(i.Name.ToLower(), i)
        Next
    End Sub

    ''' <summary>
    ''' Gets an item by name.
    ''' </summary>
    Public Overridable Function GetItemByName(identifier As String) As ManagedType Implements ICrudManager(Of ManagedType).GetItemByName
        If ItemExists(identifier) Then
            Return Items(identifier.ToLower())
        Else
            Return Nothing
        End If

    End Function

    ''' <summary>
    ''' Adds the item by name.
    ''' </summary>
    Public Overridable Function AddItem(item As ManagedType) As Boolean Implements ICrudManager(Of ManagedType).AddItem
        If ItemExists(item.Name) Then Return False

        Items.Add(item.Name.ToLower(), item)
        Return True

    End Function

    ''' <summary>
    ''' Removes the item if it exists.
    ''' </summary>
    Public Overridable Function RemoveItemByName(identifier As String) As Boolean Implements ICrudManager(Of ManagedType).RemoveItemByName
        Return Items.Remove(identifier.ToLower())
    End Function

    ''' <summary>
    ''' Saves the item.
    ''' </summary>
    Public Overridable Function UpdateItem(item As ManagedType) As Boolean Implements ICrudManager(Of ManagedType).UpdateItem
        If Not ItemExists(item.Name) Then Return False

        Items(item.Name.ToLower()) = item
        Return True
    End Function

    ''' <summary>
    ''' Returns if the item is already created.
    ''' </summary>
    Public Overridable Function ItemExists(identifier As String) As Boolean Implements ICrudManager(Of ManagedType).ItemExists
        Return Items.ContainsKey(identifier.ToLower())
    End Function

End Class
