' Builds a 3D group of child models (track, limits, wagon, target and preview wagons, selection
' bounds, and one model per spike) and keeps them in step with the Motor assigned as Data. When
' Data changes, OnDataChanged detaches from the old motor, rebuilds the spike models and
' subscribes to the new motor's spike and movement collections, so later spike adds, removals,
' resets and movement edits flow back into the group. The origin and rotation dependency
' properties feed one Transform3DGroup, built in OnUpdateModel and shared by every part. In
' preview mode, PreviewCue and the motor's movements decide PreviewPosition and the preview
' wagon's fill. Subclasses supply the actual geometry through the overridable BindToMotor,
' AddSpike and change hooks.
Imports System.Windows
Imports System.Windows.Media
Imports System.Windows.Media.Media3D
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Data
Imports System.ComponentModel
Imports System.Collections.ObjectModel
Imports System.Collections.Specialized

Imports Zenletix.SpikemarkCore

''' <summary>
''' Base class whose BindToMotor, UnBindFromMotor, AddSpike, OnPreviewPositionChanged and
''' OnSequenceChanged are empty here, so subclasses fill them in.
''' </summary>
Public Class MotorModelGroupBase
    Inherits ModelBase

#Region "Constructor"

    Public Sub New()
    End Sub

#End Region

#Region "Fields"

    ''' <summary>
    ''' Spike models in creation order; each item's Data is the Spike it draws, and RemoveSpike
    ''' finds a model by comparing that reference.
    ''' </summary>
    Protected _spikes As New ObservableCollection(Of ModelBase)
    ''' <summary>
    ''' Backing list for the Visual3D children WPF enumerates through GetVisual3DChild and
    ''' Visual3DChildrenCount; anything added as a visual child must also be in this list and must
    ''' be removed from both together, or the indexes go out of step.
    ''' </summary>
    Protected _children As New ObservableCollection(Of System.Windows.Media.Media3D.Visual3D)()
    ''' <summary>
    ''' Every part model gets the same transform in OnUpdateModel; in this class only the target and
    ''' preview wagons have their Fill changed.
    ''' </summary>
    Protected _wagonModel As New WagonModelBase()
    Protected _wagonTargetModel As New WagonModelBase()
    Protected _selectionBounds As New SelectionBoundsModel()
    Protected _wagonPreviewModel As New WagonModelBase()
    Protected _revLimitModel As New ModelBase()
    Protected _fwdLimitModel As New ModelBase()
    Protected _trackModel As New ModelBase()

    ''' <summary>
    ''' Semi-transparent fill (alpha 125 of 255) for the target wagon when WagonTargetVisible is
    ''' True; the hidden state uses Nothing, which clears the target's Fill.
    ''' </summary>
    Protected Shared TARGET_VISIBLE_BRUSH As Brush = New SolidColorBrush(Color.FromArgb(125, 100, 0, 0))
    Protected Shared TARGET_INVISIBLE_BRUSH As Brush = Nothing
    Protected Shared TARGET_SCALE_FACTOR = 1.01

#End Region

#Region "Visual3D Children"

    ''' <summary>
    ''' Indexes straight into _children, so an index outside 0 to Count-1 throws.
    ''' </summary>
    Protected Overrides Function GetVisual3DChild(ByVal index As Integer) As System.Windows.Media.Media3D.Visual3D
        Return _children.Item(index)
    End Function

    Public ReadOnly Property Children() As ObservableCollection(Of System.Windows.Media.Media3D.Visual3D)
        Get
            Return _children
        End Get
    End Property

    Protected Overrides ReadOnly Property Visual3DChildrenCount() As Integer
        Get
            Return _children.Count
        End Get
    End Property

#End Region


    ''' <summary>
    ''' Empty hook that OnDataChanged calls with the new motor before any spikes are added;
    ''' subclasses override it.
    ''' </summary>
    Protected Overridable Sub BindToMotor(ByVal motor As Motor)
    End Sub

    ''' <summary>
    ''' Called first in OnDataChanged, before listeners are removed and spikes are cleared.
    ''' </summary>
    Protected Overridable Sub UnBindFromMotor()
    End Sub


    ''' <summary>
    ''' Detaches from the spikes of whatever Data currently holds, and does nothing when Data is not
    ''' a Motor.
    ''' </summary>
    Protected Sub UnRegisterSpikeCollectionListener()
        Dim motor As Motor
        If TypeOf Data Is Motor Then
            motor = CType(Data, Motor)
            RemoveHandler motor.Spikes.CollectionChanged, AddressOf Me.OnSpikeCollectionChanged
        End If
    End Sub

    ''' <summary>
    ''' Calling this twice for one motor attaches the handler twice, so each spike change would then
    ''' be processed twice.
    ''' </summary>
    Protected Sub RegisterSpikeCollectionListener(ByVal motor As Motor)
        AddHandler motor.Spikes.CollectionChanged, AddressOf Me.OnSpikeCollectionChanged
    End Sub

    Protected Sub ClearSpikes()
        ' Clean up model spikes
        For i = _spikes.Count - 1 To 0 Step -1
            RemoveSpike(CType(_spikes.Item(i).Data, Spike))
        Next
        ' Clear at the end - Remove doesn't remove all children from the ObservableCollection
        _spikes.Clear()
    End Sub

    ''' <summary>
    ''' Adds a model for each spike already on the motor. Call it after ClearSpikes, because nothing
    ''' here skips spikes that already have a model.
    ''' </summary>
    Protected Sub StuffSpikes()
        Dim motor As Motor

        If TypeOf Data Is Motor Then
            motor = CType(Data, Motor)

            ' Add current spikes
            For Each spike As Spike In motor.Spikes
                AddSpike(spike)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Keeps one PropertyChanged subscription on each movement in the motor's list, so that added,
    ''' removed and edited movements all re-run UpdatePreviewPosition.
    ''' </summary>
    Protected Sub OnMotorMovementCollectionChanged(ByVal sender As Object, ByVal e As NotifyCollectionChangedEventArgs)

        Select Case e.Action
            Case NotifyCollectionChangedAction.Add
                For Each movement As Movement In e.NewItems
                    AddHandler movement.PropertyChanged, AddressOf OnMotorMovementChanged
                Next
                Me.UpdatePreviewPosition()

            Case NotifyCollectionChangedAction.Remove
                For Each movement As Movement In e.OldItems
                    RemoveHandler movement.PropertyChanged, AddressOf OnMotorMovementChanged
                Next
                Me.UpdatePreviewPosition()

            Case NotifyCollectionChangedAction.Reset
                ' On Reset only the OldItems given, if any, are unsubscribed. The preview is
                ' recomputed either way.
                If e.OldItems IsNot Nothing Then
                    For Each movement As Movement In e.OldItems
                        RemoveHandler movement.PropertyChanged, AddressOf OnMotorMovementChanged
                    Next
                End If
                Me.UpdatePreviewPosition()

        End Select

    End Sub

    ''' <summary>
    ''' Only a change to Value moves the preview; every other property name is ignored.
    ''' </summary>
    Protected Sub OnMotorMovementChanged(ByVal sender As Object, ByVal e As PropertyChangedEventArgs)

        If e.PropertyName.Equals("Value") Then
            Me.UpdatePreviewPosition()
        End If

    End Sub

    ''' <summary>
    ''' Picks the preview position in order: the movement whose parent is PreviewCue, then
    ''' GetNearestPrevMovement's result, then the motor's current position. For example, if cue 2
    ''' has no movement and the fallback returns cue 1's movement, the wagon moves to that position
    ''' and turns gray. Outside preview mode nothing changes.
    ''' </summary>
    Protected Sub UpdatePreviewPosition()

        If Me.IsPreviewMode Then

            ' With no cue, position 0 is set without touching the fill, so the preview wagon keeps
            ' its last colour.
            If Me.PreviewCue Is Nothing Then
                ' If there is no cue, initialize the reeler to the bottom
                Me.PreviewPosition = 0

            ElseIf TypeOf Data Is Motor Then
                Dim motor As Motor = CType(Data, Motor)
                Dim movement As Movement = motor.Movements.GetMovementByParent(Me.PreviewCue)

                ' If there is a movement related to the current cue, set
                If movement IsNot Nothing Then
                    Me.PreviewPosition = movement.Position.Value
                    ' Orange marks a position that comes from a movement of the cue itself.
                    _wagonPreviewModel.Fill = Brushes.Orange

                ' Look for the last known position of the winch at the selected cue
                Else
                    movement = motor.Movements.GetNearestPrevMovement(Me.PreviewCue)

                    ' If last known position was found, set
                    If movement IsNot Nothing Then
                        Me.PreviewPosition = movement.Position.Value

                    ' Otherwise leave the wagon where it is
                    Else
                        Me.PreviewPosition = motor.Position.Value
                    End If

                    ' Gray covers both fallbacks, so an earlier movement and the motor's current
                    ' position look the same.
                    _wagonPreviewModel.Fill = Brushes.Gray
                End If
            End If
        End If

    End Sub

    ''' <summary>
    ''' Empty hook that StuffSpikes and OnSpikeCollectionChanged call once per spike; RemoveSpike
    ''' expects the model it creates to sit in _spikes with the Spike as its Data.
    ''' </summary>
    Protected Overridable Sub AddSpike(ByVal spike As Spike)
    End Sub

    ''' <summary>
    ''' Matches by reference on Data and removes every matching model, not only the first. Each
    ''' match loses its bindings, leaves both lists and the visual tree, and then invalidates this
    ''' model.
    ''' </summary>
    Protected Sub RemoveSpike(ByVal spike As Spike)
        Dim model As ModelBase

        For i = _spikes.Count - 1 To 0 Step -1
            model = _spikes.Item(i)

            If model.Data Is spike Then
                ' Clearing bindings first stops the removed model from still tracking the spike's
                ' properties after it leaves the tree.
                BindingOperations.ClearAllBindings(model)
                _spikes.Remove(model)
                _children.Remove(model)
                Me.RemoveVisual3DChild(model)
                Me.InvalidateModel()
            End If
        Next
    End Sub

    ''' <summary>
    ''' Mirrors the motor's spike list: Add and Remove handle only the items named in the event,
    ''' Reset drops every spike model, and any other action is ignored.
    ''' </summary>
    Protected Sub OnSpikeCollectionChanged(ByVal sender As Object, ByVal e As NotifyCollectionChangedEventArgs)

        Select Case e.Action
            Case NotifyCollectionChangedAction.Add
                For Each spike As Spike In e.NewItems
                    AddSpike(spike)
                Next

            Case NotifyCollectionChangedAction.Remove
                For Each spike As Spike In e.OldItems
                    RemoveSpike(spike)
                Next

            Case NotifyCollectionChangedAction.Reset
                Me.ClearSpikes()

        End Select

    End Sub


    ''' <summary>
    ''' Leaving preview mode clears the preview wagon's fill; entering it recomputes position and
    ''' fill from the current cue.
    ''' </summary>
    Protected Overrides Sub OnIsPreviewModeChanged(ByVal oldValue As Boolean, ByVal newValue As Boolean)
        If newValue Then
            Me.UpdatePreviewPosition()

        Else
            _wagonPreviewModel.Fill = Nothing
        End If

    End Sub

    ''' <summary>
    ''' The old motor's hooks are undone and the spike models cleared before the new motor is bound
    ''' and its spikes added, so models from the two motors never mix. The RemoveHandler calls on
    ''' oldValue detach the old collections whatever Data currently returns. StuffSpikes reads Data,
    ''' not newValue, so it adds spikes only when Data already returns the new motor.
    ''' </summary>
    Protected Overrides Sub OnDataChanged(ByVal oldValue As Object, ByVal newValue As Object)

        Dim motor As Motor

        UnBindFromMotor()
        UnRegisterSpikeCollectionListener()
        ClearSpikes()

        If TypeOf oldValue Is Motor Then
            motor = CType(oldValue, Motor)
            RemoveHandler motor.Spikes.CollectionChanged, AddressOf Me.OnSpikeCollectionChanged
            RemoveHandler motor.Movements.CollectionChanged, AddressOf Me.OnMotorMovementCollectionChanged
            For Each movement As Movement In motor.Movements
                RemoveHandler movement.PropertyChanged, AddressOf OnMotorMovementChanged
            Next
        End If

        ' Movements get one collection listener plus one PropertyChanged listener each, matching
        ' what the old-motor branch removes; the preview is not recomputed here.
        If TypeOf newValue Is Motor Then
            motor = CType(newValue, Motor)
            Me.BindToMotor(motor)
            Me.StuffSpikes()
            Me.RegisterSpikeCollectionListener(motor)
            AddHandler motor.Movements.CollectionChanged, AddressOf Me.OnMotorMovementCollectionChanged
            For Each movement As Movement In motor.Movements
                AddHandler movement.PropertyChanged, AddressOf OnMotorMovementChanged
            Next
        End If

    End Sub

#Region "Bind Property"

    ''' <summary>
    ''' The overloads chain to the six-argument form: this one binds onto Me, and the next one
    ''' passes no converter parameter.
    ''' </summary>
    Protected Sub Bind(ByVal sourcePropertyName As String, ByVal source As Object, ByVal targetProperty As DependencyProperty, ByVal converter As IValueConverter)
        Bind(sourcePropertyName, source, targetProperty, Me, converter)
    End Sub

    Protected Sub Bind(ByVal sourcePropertyName As String, ByVal source As Object, ByVal targetProperty As DependencyProperty, ByVal target As DependencyObject, ByVal converter As IValueConverter)
        Bind(sourcePropertyName, source, targetProperty, target, converter, Nothing)
    End Sub

    ''' <summary>
    ''' SetBinding replaces any binding already on targetProperty, so calling Bind again for the
    ''' same property rebinds it instead of adding a second binding.
    ''' </summary>
    Protected Sub Bind(ByVal sourcePropertyName As String, ByVal source As Object, ByVal targetProperty As DependencyProperty, ByVal target As DependencyObject, ByVal converter As IValueConverter, ByVal converterParameter As Object)
        Dim binding As New Binding(sourcePropertyName)
        binding.Source = source
        binding.Converter = converter
        binding.ConverterParameter = converterParameter


        BindingOperations.SetBinding(target, targetProperty, binding)
    End Sub


#End Region

#Region "MultiBind Property"

    ''' <summary>
    ''' Creates one binding per name, all on the same source, and the converter receives their
    ''' values in the order of sourcePropertyNames.
    ''' </summary>
    Protected Sub MultiBind(ByVal sourcePropertyNames As String(), ByVal source As Object, ByVal targetProperty As DependencyProperty, ByVal target As DependencyObject, ByVal converter As IMultiValueConverter)
        Dim multiBinding As New MultiBinding
        multiBinding.Converter = converter

        For Each sourcePropertyName As String In sourcePropertyNames
            Dim binding As New Binding(sourcePropertyName)
            binding.Source = source
            multiBinding.Bindings.Add(binding)
        Next

        BindingOperations.SetBinding(target, targetProperty, multiBinding)
    End Sub

    ''' <summary>
    ''' Names and sources are paired by index, so sources needs at least as many items as names or
    ''' sources(i) throws.
    ''' </summary>
    Protected Sub MultiBind(ByVal sourcePropertyNames As String(), ByVal sources As Object(), ByVal targetProperty As DependencyProperty, ByVal target As DependencyObject, ByVal converter As IMultiValueConverter)
        Dim multiBinding As New MultiBinding
        multiBinding.Converter = converter

        For i = 0 To sourcePropertyNames.Length - 1
            Dim binding As New Binding(sourcePropertyNames(i))
            binding.Source = sources(i)
            multiBinding.Bindings.Add(binding)
        Next

        BindingOperations.SetBinding(target, targetProperty, multiBinding)
    End Sub

#End Region

    ''' <summary>
    ''' Receives PreviewPosition already rounded to Integer by the shared callback.
    ''' </summary>
    Protected Overridable Sub OnPreviewPositionChanged(ByVal oldValue As Integer, ByVal newValue As Integer)
    End Sub

    ''' <summary>
    ''' Builds one Transform3DGroup and gives the same instance to every part and spike model, so
    ''' they all move together. Children apply in order: rotate about Y, then X, then Z, then
    ''' translate. For example, with RotationY 90 and origin (5, 0, 0), the point (1, 0, 0) rotates
    ''' to (0, 0, -1) and ends at (5, 0, -1).
    ''' </summary>
    Protected Overrides Sub OnUpdateModel()

        Dim transforms As New Transform3DGroup
        Dim translate As New TranslateTransform3D(OriginX, OriginY, OriginZ)
        Dim rotateY As New RotateTransform3D(New AxisAngleRotation3D(New Vector3D(0, 1, 0), Me.RotationY))
        Dim rotateX As New RotateTransform3D(New AxisAngleRotation3D(New Vector3D(1, 0, 0), Me.RotationX))
        Dim rotateZ As New RotateTransform3D(New AxisAngleRotation3D(New Vector3D(0, 0, 1), Me.RotationZ))

        transforms.Children.Add(rotateY)
        transforms.Children.Add(rotateX)
        transforms.Children.Add(rotateZ)
        transforms.Children.Add(translate)

        _fwdLimitModel.Transform = transforms
        _revLimitModel.Transform = transforms
        _trackModel.Transform = transforms
        _wagonModel.Transform = transforms
        _wagonTargetModel.Transform = transforms
        _wagonPreviewModel.Transform = transforms
        _selectionBounds.Transform = transforms
        For Each spike As ModelBase In _spikes
            spike.Transform = transforms
        Next

    End Sub

#Region "Wagon Target Visibility"

    ''' <summary>
    ''' Only the target wagon's fill changes; its geometry and transform stay as they are.
    ''' </summary>
    Protected Overridable Sub OnWagonTargetVisibilityChanged(ByVal oldValue As Boolean, ByVal newValue As Boolean)
        If newValue Then
            _wagonTargetModel.Fill = TARGET_VISIBLE_BRUSH
        Else
            _wagonTargetModel.Fill = TARGET_INVISIBLE_BRUSH
        End If
    End Sub

#End Region

    ''' <summary>
    ''' A press anywhere in the group selects its motor, and as a tunnelling event it runs before
    ''' any child model sees the press. The cast expects Data to hold a Motor.
    ''' </summary>
    Private Sub WinchModel_PreviewMouseDown(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles Me.PreviewMouseDown
        Dim motor As Motor = CType(Me.Data, Motor)
        Show.Instance.SelectedStagehand = motor
    End Sub


#Region "WagonTargetVisible"

    ''' <summary>
    ''' Defaults to False and the callback runs only on a change, so the target fill stays as
    ''' constructed until the property first becomes True.
    ''' </summary>
    Public Shared WagonTargetVisibleProperty As DependencyProperty = DependencyProperty.Register("WagonTargetVisible", _
        GetType(Boolean), GetType(MotorModelGroupBase), New PropertyMetadata(False, AddressOf OnWagonTargetVisibilityChanged))

    Public Property WagonTargetVisible() As Boolean
        Get
            Return GetValue(WagonTargetVisibleProperty)
        End Get
        Set(ByVal value As Boolean)
            SetValue(WagonTargetVisibleProperty, value)
        End Set
    End Property
    ''' <summary>
    ''' Forwards to the instance overload with both values unboxed to Boolean.
    ''' </summary>
    Private Shared Sub OnWagonTargetVisibilityChanged(ByVal d As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
        Dim wagonModel As MotorModelGroupBase = CType(d, MotorModelGroupBase)
        wagonModel.OnWagonTargetVisibilityChanged(CBool(e.OldValue), CBool(e.NewValue))
    End Sub

#End Region

#Region "Origin X"

    ''' <summary>
    ''' The six origin and rotation properties all default to 0.0 and only call InvalidateModel on
    ''' change; OnUpdateModel rebuilds the transform from all six values.
    ''' </summary>
    Public Shared OriginXProperty As DependencyProperty = DependencyProperty.Register("OriginX", _
        GetType(Double), GetType(MotorModelGroupBase), New PropertyMetadata(0.0, AddressOf OnOriginXChanged))

    Public Property OriginX() As Double
        Get
            Return CType(GetValue(OriginXProperty), Double)
        End Get
        Set(ByVal value As Double)
            SetValue(OriginXProperty, value)
        End Set
    End Property
    Private Shared Sub OnOriginXChanged(ByVal d As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
        CType(d, MotorModelGroupBase).InvalidateModel()
    End Sub

#End Region

#Region "Origin Y"

    Public Shared OriginYProperty As DependencyProperty = DependencyProperty.Register("OriginY", _
        GetType(Double), GetType(MotorModelGroupBase), New PropertyMetadata(0.0, AddressOf OnOriginYChanged))

    Public Property OriginY() As Double
        Get
            Return CType(GetValue(OriginYProperty), Double)
        End Get
        Set(ByVal value As Double)
            SetValue(OriginYProperty, value)
        End Set
    End Property
    Private Shared Sub OnOriginYChanged(ByVal d As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
        CType(d, MotorModelGroupBase).InvalidateModel()
    End Sub

#End Region

#Region "Origin Z"

    Public Shared OriginZProperty As DependencyProperty = DependencyProperty.Register("OriginZ", _
        GetType(Double), GetType(MotorModelGroupBase), New PropertyMetadata(0.0, AddressOf OnOriginZChanged))

    Public Property OriginZ() As Double
        Get
            Return CType(GetValue(OriginZProperty), Double)
        End Get
        Set(ByVal value As Double)
            SetValue(OriginZProperty, value)
        End Set
    End Property
    Private Shared Sub OnOriginZChanged(ByVal d As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
        CType(d, MotorModelGroupBase).InvalidateModel()
    End Sub

#End Region

#Region "RotationX"

    ''' <summary>
    ''' Angles are in degrees, because OnUpdateModel passes them to AxisAngleRotation3D.
    ''' </summary>
    Public Shared RotationXProperty As DependencyProperty = DependencyProperty.Register("RotationX", _
    GetType(Double), GetType(MotorModelGroupBase), New PropertyMetadata(0.0, AddressOf OnOrientationXChanged))

    Public Property RotationX() As Double
        Get
            Return CType(GetValue(RotationXProperty), Double)
        End Get
        Set(ByVal value As Double)
            SetValue(RotationXProperty, value)
        End Set
    End Property
    Private Shared Sub OnOrientationXChanged(ByVal d As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
        CType(d, MotorModelGroupBase).InvalidateModel()
    End Sub

#End Region

#Region "RotationY"

    Public Shared RotationYProperty As DependencyProperty = DependencyProperty.Register("RotationY", _
    GetType(Double), GetType(MotorModelGroupBase), New PropertyMetadata(0.0, AddressOf OnOrientationYChanged))

    Public Property RotationY() As Double
        Get
            Return CType(GetValue(RotationYProperty), Double)
        End Get
        Set(ByVal value As Double)
            SetValue(RotationYProperty, value)
        End Set
    End Property
    Private Shared Sub OnOrientationYChanged(ByVal d As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
        CType(d, MotorModelGroupBase).InvalidateModel()
    End Sub

#End Region

#Region "RotationZ"

    Public Shared RotationZProperty As DependencyProperty = DependencyProperty.Register("RotationZ", _
    GetType(Double), GetType(MotorModelGroupBase), New PropertyMetadata(0.0, AddressOf OnOrientationZChanged))

    Public Property RotationZ() As Double
        Get
            Return CType(GetValue(RotationZProperty), Double)
        End Get
        Set(ByVal value As Double)
            SetValue(RotationZProperty, value)
        End Set
    End Property
    Private Shared Sub OnOrientationZChanged(ByVal d As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
        CType(d, MotorModelGroupBase).InvalidateModel()
    End Sub

#End Region

#Region "SpikeSource"
    Public Shared SpikeSourceProperty As DependencyProperty = DependencyProperty.Register("SpikeSource", _
        GetType(ObservableCollection(Of Object)), GetType(MotorModelGroupBase), New PropertyMetadata(Nothing, AddressOf OnSpikeSourceChanged))

    Public Property SpikeSource() As ObservableCollection(Of Object)
        Get
            Return CType(GetValue(SpikeSourceProperty), ObservableCollection(Of Object))
        End Get
        Set(ByVal value As ObservableCollection(Of Object))
            SetValue(SpikeSourceProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Only unhooks OnSpikeCollectionChanged from the outgoing collection; nothing here subscribes
    ''' to the incoming one.
    ''' </summary>
    Private Shared Sub OnSpikeSourceChanged(ByVal d As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
        ' Unregister old property change listener
        Dim reelerModel As MotorModelGroupBase = CType(d, MotorModelGroupBase)
        Dim oldspikes As ObservableCollection(Of Object) = CType(e.OldValue, ObservableCollection(Of Object))
        Dim newspikes As ObservableCollection(Of Object) = CType(e.OldValue, ObservableCollection(Of Object))
        If oldspikes IsNot Nothing Then
            RemoveHandler oldspikes.CollectionChanged, AddressOf reelerModel.OnSpikeCollectionChanged
        End If
    End Sub

#End Region

#Region "PreviewCue"
    Public Shared PreviewCueProperty As DependencyProperty = DependencyProperty.Register("PreviewCue", _
        GetType(Cue), GetType(MotorModelGroupBase), New PropertyMetadata(Nothing, AddressOf OnPreviewCueChanged))

    Public Property PreviewCue() As Cue
        Get
            Return CType(GetValue(PreviewCueProperty), Cue)
        End Get
        Set(ByVal value As Cue)
            SetValue(PreviewCueProperty, value)
        End Set
    End Property
    ''' <summary>
    ''' Outside preview mode the new cue is only stored, and OnIsPreviewModeChanged applies it once
    ''' preview mode is switched on.
    ''' </summary>
    Private Shared Sub OnPreviewCueChanged(ByVal d As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
        Dim reelerModel As MotorModelGroupBase = CType(d, MotorModelGroupBase)
        Dim newCue As Cue = CType(e.NewValue, Cue)
        If reelerModel.IsPreviewMode Then
            reelerModel.UpdatePreviewPosition()
            reelerModel.InvalidateModel()
        End If
    End Sub

#End Region

#Region "PreviewPosition"

    ''' <summary>
    ''' Stored as Double for binding, but reaches subclasses as Integer.
    ''' </summary>
    Public Shared PreviewPositionProperty As DependencyProperty = DependencyProperty.Register("PreviewPosition", _
            GetType(Double), GetType(MotorModelGroupBase), New PropertyMetadata(0.0, AddressOf OnPreviewPositionChanged))
    Public Property PreviewPosition() As Double
        Get
            Return CType(GetValue(PreviewPositionProperty), Double)
        End Get
        Set(ByVal value As Double)
            SetValue(PreviewPositionProperty, value)
        End Set
    End Property
    Private Shared Sub OnPreviewPositionChanged(ByVal d As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
        ' CInt rounds to the nearest integer, with halves going to the even one: 2.5 becomes 2,
        ' 3.5 becomes 4, 3.7 becomes 4. A change that keeps the same rounded value still calls the
        ' hook, so 2.2 to 2.4 arrives as 2 and 2.
        CType(d, MotorModelGroupBase).OnPreviewPositionChanged(CInt(CType(e.OldValue, Double)), CInt(CType(e.NewValue, Double)))
    End Sub

#End Region

#Region "Sequence"
    Public Shared SequenceProperty As DependencyProperty = DependencyProperty.Register("Sequence", _
        GetType(Sequence), GetType(MotorModelGroupBase), New PropertyMetadata(Nothing, AddressOf OnSequenceChanged))

    Public Property Sequence() As Sequence
        Get
            Return CType(GetValue(SequenceProperty), Sequence)
        End Get
        Set(ByVal value As Sequence)
            SetValue(SequenceProperty, value)
        End Set
    End Property
    Private Shared Sub OnSequenceChanged(ByVal d As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
        CType(d, MotorModelGroupBase).OnSequenceChanged(CType(e.OldValue, Sequence), CType(e.NewValue, Sequence))
    End Sub
    ''' <summary>
    ''' Does nothing in the base class; subclasses react to the assigned Sequence here.
    ''' </summary>
    Protected Overridable Sub OnSequenceChanged(ByVal oldValue As Sequence, ByVal newValue As Sequence)
    End Sub
#End Region

End Class
