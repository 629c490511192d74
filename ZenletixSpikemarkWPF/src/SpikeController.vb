' Keeps one SpikeVisual per spike view model under a single ModelVisual3D, in step with the spike
' collection, each spike's Value and the motor position. Subclasses supply only
' CreateSpikeTransform, which the base calls when a spike is added and again whenever transforms
' are rebuilt. The spike-to-visual dictionary is the shared state; adding, removing and clearing
' keep it, the Visual's children and the PropertyChanged subscriptions matching. Updates raised by
' events are marshalled to the dispatcher with a synchronous Invoke.
Imports System.Windows
Imports System.Windows.Media
Imports System.Windows.Media.Media3D
Imports System.Windows.Threading
Public MustInherit Class SpikeController
    Private _Visual As New ModelVisual3D
    Protected _spikeCollection As ObjectModel.ObservableCollection(Of ViewModels.Movements.SpikeVM)
    Protected _spikeToVisual As New Dictionary(Of ViewModels.Movements.SpikeVM, SpikeVisual)
    Protected _spikeHeight As Double

    Protected _motorPosition As SpikemarkCore.Position
    Protected _sceneryDims As Media3D.Size3D

    Public ReadOnly Property Visual As ModelVisual3D
        Get
            Return _Visual
        End Get
    End Property

    Protected MustOverride Function CreateSpikeTransform(spike As ViewModels.Movements.SpikeVM) As Transform3D

    Public Sub New(spikes As ObjectModel.ObservableCollection(Of ViewModels.Movements.SpikeVM), sceneryDims As Size3D, motorPosition As SpikemarkCore.Position)
        ' Spike height comes from the Y size of the scenery.
        _spikeHeight = sceneryDims.Y
        _sceneryDims = sceneryDims

        _motorPosition = motorPosition
        AddHandler _motorPosition.PropertyChanged, AddressOf OnMotorPositionChanged

        ' The motor position is stored before the collection is loaded because building each
        ' spike's transform can read it.
        ChangeSpikeCollection(spikes)
    End Sub

    ''' <summary>
    ''' Unhooks the old collection first so its later changes no longer reach this controller, then
    ''' rebuilds every visual from the new one.
    ''' </summary>
    Public Sub ChangeSpikeCollection(newSpikes As ObjectModel.ObservableCollection(Of ViewModels.Movements.SpikeVM))
        If _spikeCollection IsNot Nothing Then
            RemoveHandler _spikeCollection.CollectionChanged, AddressOf OnSpikeCollectionChanged
        End If
        ClearSpikes()
        _spikeCollection = newSpikes
        AddHandler _spikeCollection.CollectionChanged, AddressOf OnSpikeCollectionChanged
        StuffSpikes()
    End Sub

    ''' <summary>
    ''' Replace and Move fall into the empty Else branch and leave the visuals unchanged; Reset
    ''' drops every visual.
    ''' </summary>
    Protected Sub OnSpikeCollectionChanged(sender As Object, e As Specialized.NotifyCollectionChangedEventArgs)
        Select Case e.Action
            Case Specialized.NotifyCollectionChangedAction.Add
                For Each spike As ViewModels.Movements.SpikeVM In e.NewItems
                    AddSpike(spike)
                Next
            Case Specialized.NotifyCollectionChangedAction.Remove
                For Each spike As ViewModels.Movements.SpikeVM In e.OldItems
                    RemoveSpike(spike)
                Next
            Case Specialized.NotifyCollectionChangedAction.Reset
                ClearSpikes()
            Case Else

        End Select
    End Sub

    Protected Sub StuffSpikes()
        For Each spike In _spikeCollection
            AddSpike(spike)
        Next
    End Sub
    Public Sub ClearSpikes()
        For Each spike In _spikeToVisual.Keys
            RemoveHandler spike.PropertyChanged, AddressOf OnSpikePropertyChanged
        Next

        Visual.Children.Clear()
        _spikeToVisual.Clear()
    End Sub

    Protected Sub RemoveSpike(spike As ViewModels.Movements.SpikeVM)
        Dim spikeVisual As SpikeVisual = Nothing
        _spikeToVisual.TryGetValue(spike, spikeVisual)

        If spikeVisual IsNot Nothing Then
            Visual.Children.Remove(spikeVisual.Visual)
            _spikeToVisual.Remove(spike)
            RemoveHandler spike.PropertyChanged, AddressOf OnSpikePropertyChanged
        End If
    End Sub

    ''' <summary>
    ''' Dictionary.Add throws for a spike instance that is already present, before any handler or
    ''' visual is attached.
    ''' </summary>
    Protected Overridable Sub AddSpike(spike As ViewModels.Movements.SpikeVM)
        Dim spikVis As New SpikeVisual(_spikeHeight, CreateSpikeTransform(spike))
        _spikeToVisual.Add(spike, spikVis)

        AddHandler spike.PropertyChanged, AddressOf OnSpikePropertyChanged

        Visual.Children.Add(spikVis.Visual)
    End Sub

    ''' <summary>
    ''' Only the heights change; the spike transforms are kept as they are.
    ''' </summary>
    Public Overridable Sub UpdateSceneryDimensions(newSceneryDims As Media3D.Size3D)
        _spikeHeight = newSceneryDims.Y
        _sceneryDims = newSceneryDims
        For Each visual As SpikeVisual In _spikeToVisual.Values
            visual.UpdateHeight(_spikeHeight)
        Next
    End Sub

    ''' <summary>
    ''' The subscription moves to the new position object, so later changes on the old one stop
    ''' rebuilding transforms.
    ''' </summary>
    Public Overridable Sub UpdateMotorPosition(newPosition As SpikemarkCore.Position)
        If _motorPosition IsNot Nothing Then RemoveHandler _motorPosition.PropertyChanged, AddressOf OnMotorPositionChanged
        _motorPosition = newPosition
        AddHandler _motorPosition.PropertyChanged, AddressOf OnMotorPositionChanged

        GetADispatcher().Invoke(Sub()
                                    UpdateSpikeTransforms()
                                End Sub)
    End Sub


    Protected Sub UpdateSpikeTransforms()
        For Each kvp In _spikeToVisual
            UpdateSpikeTransform(kvp.Key, kvp.Value)
        Next
    End Sub

    Protected Overridable Sub UpdateSpikeTransform(spike As ViewModels.Movements.SpikeVM, spikeVisual As SpikeVisual)

        spikeVisual.UpdateTransform(CreateSpikeTransform(spike))
    End Sub

    Public Sub OnSpikePropertyChanged(sender As Object, e As ComponentModel.PropertyChangedEventArgs)
        ' Only a Value change moves a spike, and a spike missing from the dictionary is ignored.
        If e.PropertyName = "Value" Then
            Dim spikeVM = DirectCast(sender, ViewModels.Movements.SpikeVM)
            Dim visual As SpikeVisual = Nothing
            _spikeToVisual.TryGetValue(spikeVM, visual)

            If visual IsNot Nothing Then
                GetADispatcher.Invoke(Sub()
                                          UpdateSpikeTransform(spikeVM, visual)
                                      End Sub)
            End If
        End If
    End Sub

    Public Sub OnMotorPositionChanged(sender As Object, e As ComponentModel.PropertyChangedEventArgs)
        ' MinReverse and Units are the motor properties the linear offset conversion reads; any
        ' other property change is ignored.
        If e.PropertyName = "MinReverse" OrElse e.PropertyName = "Units" Then
            GetADispatcher().Invoke(Sub()
                                        UpdateSpikeTransforms()
                                    End Sub)
        End If
    End Sub

    'Helper function to get a dispatcher
    Public Shared Function GetADispatcher() As Dispatcher
        ' Without a running application, this falls back to the dispatcher of the calling thread,
        ' which WPF creates on first access.
        If My.Application IsNot Nothing Then
            Return My.Application.Dispatcher
        Else
            Return Dispatcher.CurrentDispatcher
        End If
    End Function
End Class
