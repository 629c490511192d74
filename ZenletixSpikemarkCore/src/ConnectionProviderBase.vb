''' <summary>
''' Holds a persisted mapping from component ids to connection addresses and builds connections from
''' it, while subclasses supply the mapping store, the defaults and CreateConnection.
''' GetNewConnection looks an id up and hands its address to CreateConnection, and the edit methods
''' mark the component dirty so changes are saved.
''' </summary>
Public MustInherit Class ConnectionProviderBase
    Inherits PersistableComponent

    Protected Sub New()
    End Sub

    Dim _autoConnect As Boolean
    Public Property AutoReconnectToggle As Boolean
        Get
            Return _autoConnect
        End Get
        Set(value As Boolean)
            If value <> _autoConnect Then
                _autoConnect = value
                NotifyPropertyChanged("AutoReconnectToggle")
            End If
        End Set
    End Property
    Public MustOverride Property IdToAddressMapping As Dictionary(Of Integer, String)
    Protected MustOverride ReadOnly Property DefaultAddressMapping As Dictionary(Of Integer, String)
    Public MustOverride Function CreateConnection(address As String) As IConnection

    Protected Overridable Property _globalId As Integer = 0

    Public Overridable Function GetNewConnection(componentId As Integer) As IConnection
        ' Indexing throws KeyNotFoundException for an unmapped id; GetAddressForComponent can test
        ' first.
        Dim addr = IdToAddressMapping(componentId)
        Return CreateConnection(addr)
    End Function

    Public Overridable Sub AddMapping(id As Integer, address As String)
        ' Both replacing an existing id and adding a new id mark dirty.
        If IdToAddressMapping.ContainsKey(id) Then
            IdToAddressMapping(id) = address
            IsDirty = True
        Else
            IdToAddressMapping.Add(id, address)
            IsDirty = True
        End If
    End Sub

    Public Overridable Sub RemoveMapping(id As Integer)
        ' Marks dirty even when the id was not present.
        IdToAddressMapping.Remove(id)
        IsDirty = True
    End Sub

    Public Overridable Function GetAddressForComponent(id As Integer) As String
        Dim val As String = ""
        If IdToAddressMapping.TryGetValue(id, val)
            Return val
        End If
        ' An unmapped id yields Nothing rather than an empty string.
        Return Nothing
    End Function

    Public Overridable Sub ResetToDefault()
        ' Copies each default entry into the cleared mapping rather than replacing the dictionary
        ' instance, and restarts _globalId at 0.
        IdToAddressMapping.Clear()
        For Each kvp In DefaultAddressMapping
            IdToAddressMapping.Add(kvp.Key, kvp.Value)
        Next kvp
        _globalId = 0
        IsDirty = True
    End Sub
End Class
