''' <summary>
''' Calls a send method whenever a watched property of a component changes.
''' </summary>
Public Class Observer
    ''' <summary>
    ''' Function pointer to the function that'll be used to send the object.
    ''' </summary>
    Private ReadOnly _sendMethod As SendMethod
    Private ReadOnly _component As BaseComponent
    Private ReadOnly _watchProperty As String

    ''' <summary>
    ''' Subscribes at construction. The component's event keeps this observer alive and sending
    ''' until Unregister is called.
    ''' </summary>
    Sub New(ByVal c As BaseComponent, ByVal p As String, ByVal method As SendMethod)
        _component = c
        _watchProperty = p
        _sendMethod = method

        AddHandler _component.PropertyChanged, AddressOf HandlePropertyChanged
    End Sub

    ReadOnly Property Component As BaseComponent
        Get
            Return _component
        End Get
    End Property

    ReadOnly Property WatchProperty As String
        Get
            Return _watchProperty
        End Get
    End Property


    ''' <summary>
    ''' Remove the handler from the component.
    ''' </summary>
    Public Sub Unregister()
        RemoveHandler _component.PropertyChanged, AddressOf HandlePropertyChanged
    End Sub

    Private Sub HandlePropertyChanged(sender As Object, e As System.ComponentModel.PropertyChangedEventArgs)
        ' Only the exact property name passed to NotifyPropertyChanged triggers a send. Other
        ' properties are ignored.
        If e.PropertyName = WatchProperty Then
            _sendMethod.Invoke()
        End If
    End Sub

    Delegate Sub SendMethod()

End Class
