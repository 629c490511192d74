' Keeps a set of outputs in step with a watched collection. The constructor subscribes to the
' collection's change notifications, and each add, remove or reset is routed to abstract members
' that derived classes implement to create or discard outputs. When the collection is a
' StagehandCollection, a motor joining or leaving a group is handled the same way as a single-item
' add or remove. Derived classes fill the Outputs list and use the Connection to send.
Imports System.Collections.Generic
Imports System.Collections.ObjectModel
Imports System.Collections.Specialized
Imports System.ComponentModel

Imports ZENLETIX.Logging

Namespace ShowControlOutput
Public MustInherit Class BaseCommunicationController
    Implements INotifyPropertyChanged

    Public MustOverride Sub CopyFrom(controller As BaseCommunicationController)

    ''' <summary>
    ''' Handlers are attached here and nothing in this class detaches them, so the collection keeps
    ''' a reference to this controller for as long as the subscriptions exist.
    ''' </summary>
    Public Sub New(c As INotifyCollectionChanged)

        _collection = c
        AddHandler _collection.CollectionChanged, AddressOf HandleCollectionChanged

        ' Only StagehandCollection has the group events, so any other collection gets add, remove
        ' and reset routing only.
        If TypeOf c Is StagehandCollection Then
            AddHandler CType(_collection, StagehandCollection).MotorAddedToGroup, AddressOf HandleMotorAddedToGroup
            AddHandler CType(_collection, StagehandCollection).MotorRemovedFromGroup, AddressOf HandleMotorRemovedFromGroup
        End If
    End Sub

    Public Property Connection As IShowControlConnection

    Private ReadOnly _collection As INotifyCollectionChanged
    Public ReadOnly Property Collection As INotifyCollectionChanged
        Get
            Return _collection
        End Get
    End Property

    Protected ReadOnly _outputs As New ObservableCollection(Of BaseCommunicationOutput)
    Public ReadOnly Property Outputs As ObservableCollection(Of BaseCommunicationOutput)
        Get
            Return _outputs
        End Get
    End Property


    ''' <summary>
    ''' Replace and Move actions match none of the three checks and change no outputs, and a Reset
    ''' drops every output without re-adding any, so the set stays empty until later Add events
    ''' arrive.
    ''' </summary>
    Private Sub HandleCollectionChanged(sender As Object, e As NotifyCollectionChangedEventArgs)

        If e.Action = NotifyCollectionChangedAction.Add Then
            AddNewOutput(e.NewItems)
        End If

        If e.Action = NotifyCollectionChangedAction.Remove Then
            RemoveOutputs(e.OldItems)
        End If

        If e.Action = NotifyCollectionChangedAction.Reset Then
            RemoveAllOutputs()
        End If
    End Sub

    Protected MustOverride Sub AddNewOutput(items As IList)

    Protected MustOverride Sub RemoveOutputs(items As IList)

    Protected MustOverride Sub RemoveOutput(output As BaseCommunicationOutput)

    Protected MustOverride Sub RemoveAllOutputs()

    Private Sub HandleMotorAddedToGroup(sender As Motor)
        ' The single motor is wrapped in a one-item list so AddNewOutput gets the same IList shape
        ' that a collection Add event passes as NewItems.
        AddNewOutput(New List(Of Object)({sender}))
    End Sub

    Private Sub HandleMotorRemovedFromGroup(sender As Motor)
        RemoveOutputs(New List(Of Object)({sender}))
    End Sub

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' The name passed must match a property name for bound listeners to refresh that property.
    ''' </summary>
    Protected Overridable Sub NotifyPropertyChanged(propName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
    End Sub
End Class
End Namespace
