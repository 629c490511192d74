' Caches one ActionablePropertiesList and one ActionableMethodsList per type in shared
' dictionaries, creating each the first time it is requested. After that, later calls for the same
' type get the same instance, and the reflection scan does not run again.
Imports Zenletix.SpikemarkCore.SpikemarkActions

Namespace SpikemarkActions

Public MustInherit Class ActionablePool
    Protected Sub New()

    End Sub

    ''' <summary>
    ''' Values are stored as Object because each list is generic over a different T; the type key
    ''' guarantees the cast back is correct.
    ''' </summary>
    Private Shared Property ActionableProperties As New Dictionary(Of Type, Object)
    Public Shared Function GetActionableProperties(Of T)() As ActionablePropertiesList(Of T)
        Dim classType As Type = GetType(T)
        If ActionableProperties.ContainsKey(classType) Then
            Return DirectCast(ActionableProperties(classType), ActionablePropertiesList(Of T))
        End If

        ' Built and stored only on the first request for T.
        Dim newPropertyList As New ActionablePropertiesList(Of T)
        ActionableProperties.Add(classType, newPropertyList)
        Return newPropertyList
    End Function

    Private Shared Property ActionableMethods As New Dictionary(Of Type, Object)
    Public Shared Function GetActionableMethods(Of T)() As ActionableMethodsList(Of T)
        Dim classType As Type = GetType(T)
        If ActionableMethods.ContainsKey(classType) Then
            Return DirectCast(ActionableMethods(classType), ActionableMethodsList(Of T))
        End If

        Dim newMethods As New ActionableMethodsList(Of T)
        ActionableMethods.Add(classType, newMethods)
        Return newMethods
    End Function
End Class
End Namespace
