' Renders one motor view model in 3D as a fixed set of part models (track, both limits, wagon,
' wagon target, selection bounds) plus one child model per spike of the motor's BackingMotor.
' Setting Data drives the whole life cycle. OnDataChanged unbinds the old motor, stops listening
' to its spike collection and removes every spike model. It then lets the derived class bind,
' builds spike models through the derived AddSpike, and listens for later spike changes. _spikes
' and _children are shared by these steps and by the Visual3D child overrides. OnUpdateModel
' places every part with one transform built from the inherited origin and rotation properties.
Imports System.Collections.ObjectModel
Imports System.Collections.Specialized
Imports System.Windows
Imports System.Windows.Controls
Imports Zenletix.SpikemarkCore
Imports Zenletix.SpikemarkCore.Spikes
Imports Zenletix.SpikemarkWPF.Controls.Model_Parts.Base_Classes
Imports Zenletix.SpikemarkWPF.ViewModels.Stagehands

Namespace Controls.Model_Parts.Base_Classes

    ''' <summary>
    ''' Derived classes supply BindToMotorViewModel, UnBindFromMotorViewModel and AddSpike.
    ''' RemoveSpike, ClearSpikes and OnUpdateModel only see spike models listed in _spikes, so a
    ''' model that AddSpike leaves out of _spikes is never removed or repositioned by this class.
    ''' </summary>
    Public MustInherit Class MotorVMModelGroupBase : Inherits BindableModelBase

#Region "Event"
        ''' <summary>
        ''' Raised on every mouse press over the group, carrying the bound MotorVM and whether
        ''' either Ctrl key was held at that moment.
        ''' </summary>
        Public Event MotorSelected(ByVal vm As MotorVM, ByVal isCtrlKey As Boolean)
#End Region

        ''' <summary>
        ''' One model per spike, linked to its Spike through the model's Data; RemoveSpike finds
        ''' models by that link.
        ''' </summary>
        Protected _spikes As New ObservableCollection(Of ModelBase)
        Protected _wagonModel As New WagonModelBase
        Protected _wagonTargetModel As New WagonModelBase
        Protected _selectionBounds As New SelectionBoundsModel
        Protected _revLimitModel As New ModelBase
        Protected _fwdLimitModel As New ModelBase
        Protected _trackModel As New ModelBase

        ''' <summary>
        ''' Backing list for the Visual3D child overrides below: its Count is the child count and
        ''' GetVisual3DChild indexes straight into it, so an index outside 0 to Count-1 throws.
        ''' </summary>
        Protected _children As New ObservableCollection(Of System.Windows.Media.Media3D.Visual3D)

        ''' <summary>
        ''' Shared by every instance; alpha 125 of 255 makes the wagon target roughly half
        ''' transparent when shown.
        ''' </summary>
        Protected Shared TARGET_VISIBLE_BRUSH As System.Windows.Media.Brush = New System.Windows.Media.SolidColorBrush(System.Windows.Media.Color.FromArgb(CByte(125), CByte(100), CByte(0), CByte(0)))
        ''' <summary>
        ''' Nothing clears the target's Fill when it is hidden.
        ''' </summary>
        Protected Shared TARGET_INVISIBLE_BRUSH As System.Windows.Media.Brush = Nothing

        Protected Sub New()

        End Sub

        ''' <summary>
        ''' Nothing whenever Data is not a MotorVM, so callers test one value instead of casting
        ''' Data themselves.
        ''' </summary>
        Private ReadOnly Property MyMotor() As Motor
            Get
                Dim motorVM As MotorVM = TryCast(Data, MotorVM)
                If motorVM Is Nothing Then
                    Return Nothing
                Else
                    Return motorVM.BackingMotor
                End If
            End Get
        End Property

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

        ''' <summary>
        ''' Runs after Data already holds newValue, so MyMotor inside StuffSpikes sees the new
        ''' motor. Teardown comes first, and ClearSpikes works from _spikes rather than from the
        ''' motor, so it still finds the old models. Removing the handler keeps later spike edits on
        ''' the old motor from adding models to this group.
        ''' </summary>
        Protected Overrides Sub OnDataChanged(ByVal oldValue As Object, ByVal newValue As Object)
            ' Detach from previous motorVM
            UnBindFromMotorViewModel()
            Dim oldMotorVM As MotorVM = TryCast(oldValue, MotorVM)
            If oldMotorVM IsNot Nothing AndAlso oldMotorVM.BackingMotor IsNot Nothing Then
                RemoveHandler oldMotorVM.BackingMotor.Spikes.CollectionChanged, AddressOf OnSpikeCollectionChanged
            End If
            ClearSpikes()

            Dim motorVM As MotorVM = TryCast(newValue, MotorVM)
            If motorVM IsNot Nothing Then
                BindToMotorViewModel(motorVM)
                ' Existing spikes get models before the listener is attached, so later Add
                ' notifications only cover spikes added afterwards.
                StuffSpikes()
                RegisterSpikeCollectionListener(motorVM)
            End If
        End Sub
        Protected MustOverride Sub BindToMotorViewModel(ByVal motor As MotorVM)
        Protected MustOverride Sub UnBindFromMotorViewModel()

        ''' <summary>
        ''' DirectCast throws if Data holds something other than a MotorVM; an empty Data passes
        ''' Nothing to listeners.
        ''' </summary>
        Private Sub WinchModel_PreviewMouseDown(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles Me.PreviewMouseDown
            Dim isCtrlKey As Boolean = System.Windows.Input.Keyboard.IsKeyDown(System.Windows.Input.Key.LeftCtrl) Or System.Windows.Input.Keyboard.IsKeyDown(System.Windows.Input.Key.RightCtrl)
            RaiseEvent MotorSelected(DirectCast(Me.Data, MotorVM), isCtrlKey)
        End Sub

        ''' <summary>
        ''' Walks _spikes from the end so that removing an entry does not shift the entries still to
        ''' visit. Every model whose Data is this exact Spike instance (a reference test) is
        ''' unbound, dropped from both lists and from the visual tree, and invalidated. A spike with
        ''' no model changes nothing.
        ''' </summary>
        Protected Sub RemoveSpike(ByVal spike As Spike)
            For i As Integer = _spikes.Count - 1 To 0 Step -1
                Dim spikeModel As ModelBase = _spikes.Item(i)
                If spikeModel.Data Is spike Then
                    System.Windows.Data.BindingOperations.ClearAllBindings(spikeModel)
                    _spikes.Remove(spikeModel)
                    _children.Remove(spikeModel)
                    RemoveVisual3DChild(spikeModel)
                    InvalidateModel()
                End If
            Next
        End Sub

        ''' <summary>
        ''' Creates models only through the derived AddSpike; with no MotorVM bound it does nothing.
        ''' </summary>
        Protected Sub StuffSpikes()
            If MyMotor IsNot Nothing Then
                For Each spike As Spike In MyMotor.Spikes
                    AddSpike(spike)
                Next
            End If
        End Sub
        ''' <summary>
        ''' Each model's Data must be a Spike for the cast to succeed; the final Clear drops
        ''' anything RemoveSpike did not take out.
        ''' </summary>
        Protected Sub ClearSpikes()
            For i As Integer = _spikes.Count - 1 To 0 Step -1
                RemoveSpike(CType(_spikes(i).Data, Spike))
            Next
            _spikes.Clear()
        End Sub
        Protected MustOverride Sub AddSpike(ByVal spike As Spike)

        ''' <summary>
        ''' Requires motorVm.BackingMotor to be set, since its Spikes collection is used directly.
        ''' </summary>
        Protected Sub RegisterSpikeCollectionListener(ByVal motorVm As MotorVM)
            AddHandler motorVm.BackingMotor.Spikes.CollectionChanged, AddressOf OnSpikeCollectionChanged
        End Sub
        ''' <summary>
        ''' Uses the currently bound motor, so it must run before Data changes to detach from the
        ''' right collection.
        ''' </summary>
        Protected Sub UnRegisterSpikeCollectionListener()
            If MyMotor IsNot Nothing Then
                RemoveHandler MyMotor.Spikes.CollectionChanged, AddressOf OnSpikeCollectionChanged
            End If
        End Sub

        ''' <summary>
        ''' Keeps the spike models in step with the motor's spike collection. Added items get models
        ''' and removed items lose theirs. Reset tears all models down and does not rebuild them
        ''' from the collection.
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
                    ClearSpikes()

                ' Replace and Move leave the spike models as they are.
                Case NotifyCollectionChangedAction.Replace, NotifyCollectionChangedAction.Move
            End Select
        End Sub

        ''' <summary>
        ''' Transform3DGroup applies its children in order, so each point is rotated about Y, then
        ''' X, then Z around its local origin, and only then moved to (OriginX, OriginY, OriginZ).
        ''' Example: RotationY 90 turns (1,0,0) into (0,0,-1), and an origin of (5,0,0) then puts it
        ''' at (5,0,-1).
        ''' </summary>
        Protected Overrides Sub OnUpdateModel()
            Dim masterTransformGroup As New System.Windows.Media.Media3D.Transform3DGroup()
            Dim originTransform As New System.Windows.Media.Media3D.TranslateTransform3D(OriginX, OriginY, OriginZ)
            Dim rotationYTransform As New System.Windows.Media.Media3D.RotateTransform3D(New System.Windows.Media.Media3D.AxisAngleRotation3D(New System.Windows.Media.Media3D.Vector3D(0, 1, 0), RotationY))
            Dim rotationXTransform As New System.Windows.Media.Media3D.RotateTransform3D(New System.Windows.Media.Media3D.AxisAngleRotation3D(New System.Windows.Media.Media3D.Vector3D(1, 0, 0), RotationX))
            Dim rotationZTransform As New System.Windows.Media.Media3D.RotateTransform3D(New System.Windows.Media.Media3D.AxisAngleRotation3D(New System.Windows.Media.Media3D.Vector3D(0, 0, 1), RotationZ))
            masterTransformGroup.Children.Add(rotationYTransform)
            masterTransformGroup.Children.Add(rotationXTransform)
            masterTransformGroup.Children.Add(rotationZTransform)
            masterTransformGroup.Children.Add(originTransform)

            ' Every part and spike model shares the same group instance, so all of them stay
            ' aligned; a model added after this runs keeps its own transform until the next
            ' update.
            _fwdLimitModel.Transform = masterTransformGroup
            _revLimitModel.Transform = masterTransformGroup
            _trackModel.Transform = masterTransformGroup
            _wagonModel.Transform = masterTransformGroup
            _wagonTargetModel.Transform = masterTransformGroup
            _selectionBounds.Transform = masterTransformGroup
            For Each spike As ModelBase In _spikes
                spike.Transform = masterTransformGroup
            Next
        End Sub

        ''' <summary>
        ''' Stored as a Double but handed to the overridable hook as an Integer.
        ''' </summary>
        Public Shared PreviewPositionProperty As DependencyProperty = DependencyProperty.Register("PreviewPosition", GetType(Double), GetType(MotorVMModelGroupBase), New PropertyMetadata(CDbl(0), AddressOf OnPreviewPositionChanged))
        Public Property PreviewPosition As Double
            Get
                Return CDbl(GetValue(PreviewPositionProperty))
            End Get
            Set(ByVal value As Double)
                SetValue(PreviewPositionProperty, value)
            End Set
        End Property
        Private Shared Sub OnPreviewPositionChanged(ByVal d As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
            Dim model As MotorVMModelGroupBase = DirectCast(d, MotorVMModelGroupBase)
            ' CInt rounds to the nearest whole number, with halves going to the even neighbour:
            ' 3.7 gives 4 and 2.5 gives 2. A change from 2.2 to 2.4 therefore reaches the hook as
            ' 2 to 2.
            Dim oldValue As Integer = CInt(CDbl(e.OldValue))
            Dim newValue As Integer = CInt(CDbl(e.NewValue))
            model.OnPreviewPositionChanged(oldValue, newValue)
        End Sub
        ''' <summary>
        ''' Empty here; derived classes override it to react to the preview position.
        ''' </summary>
        Protected Overridable Sub OnPreviewPositionChanged(ByVal oldValue As Integer, ByVal newValue As Integer)

        End Sub

        ''' <summary>
        ''' Defaults to False (CBool of Nothing). The callback fires only when the value changes, so
        ''' the target's Fill is left untouched until WagonTargetVisible first becomes True.
        ''' </summary>
        Public Shared WagonTargetVisibleProperty As DependencyProperty = DependencyProperty.Register("WagonTargetVisible", GetType(Boolean), GetType(MotorVMModelGroupBase), New PropertyMetadata(CBool(Nothing), AddressOf OnWagonTargetVisibilityChanged))
        Public Property WagonTargetVisible As Boolean
            Get
                Return CBool(GetValue(WagonTargetVisibleProperty))
            End Get
            Set(ByVal value As Boolean)
                SetValue(WagonTargetVisibleProperty, value)
            End Set
        End Property
        Private Shared Sub OnWagonTargetVisibilityChanged(ByVal d As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
            Dim model As MotorVMModelGroupBase = DirectCast(d, MotorVMModelGroupBase)
            Dim oldValue As Boolean = CBool(e.OldValue)
            Dim newValue As Boolean = CBool(e.NewValue)
            model.OnWagonTargetVisibilityChanged(oldValue, newValue)
        End Sub
        ''' <summary>
        ''' Visibility is expressed only through the Fill brush of the target model.
        ''' </summary>
        Protected Overridable Sub OnWagonTargetVisibilityChanged(ByVal oldValue As Boolean, ByVal newValue As Boolean)
            If newValue Then
                _wagonTargetModel.Fill = TARGET_VISIBLE_BRUSH
            Else
                _wagonTargetModel.Fill = TARGET_INVISIBLE_BRUSH
            End If
        End Sub

        Public Shared SpikeSourceProperty As DependencyProperty = DependencyProperty.Register("SpikeSource", GetType(ObservableCollection(Of Object)), GetType(MotorVMModelGroupBase), New PropertyMetadata(Nothing, AddressOf OnSpikeSourceChanged))
        Public Property SpikeSource As ObservableCollection(Of Object)
            Get
                Return CType(GetValue(SpikeSourceProperty), ObservableCollection(Of Object))
            End Get
            Set(ByVal value As ObservableCollection(Of Object))
                SetValue(SpikeSourceProperty, value)
            End Set
        End Property
        ''' <summary>
        ''' Detaches OnSpikeCollectionChanged from the replaced collection, so that collection's
        ''' later changes stop reaching this group.
        ''' </summary>
        Private Shared Sub OnSpikeSourceChanged(ByVal d As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
            Dim model As MotorVMModelGroupBase = DirectCast(d, MotorVMModelGroupBase)
            Dim oldValue As ObservableCollection(Of Object) = CType(e.OldValue, ObservableCollection(Of Object))
            Dim newValue As ObservableCollection(Of Object) = CType(e.OldValue, ObservableCollection(Of Object))
            If oldValue IsNot Nothing Then
                RemoveHandler oldValue.CollectionChanged, AddressOf model.OnSpikeCollectionChanged
            End If
        End Sub

        ''' <summary>
        ''' DirectCast accepts Nothing, so clearing this property reaches OnSequenceChanged with
        ''' newValue Nothing.
        ''' </summary>
        Public Shared PresetSequenceProperty As DependencyProperty = DependencyProperty.Register("Sequence", GetType(PresetSequence), GetType(MotorVMModelGroupBase), New PropertyMetadata(Nothing, AddressOf OnSequenceChanged))
        Public Property PresetSequence As PresetSequence
            Get
                Return CType(GetValue(PresetSequenceProperty), PresetSequence)
            End Get
            Set(ByVal value As PresetSequence)
                SetValue(PresetSequenceProperty, value)
            End Set
        End Property
        Private Shared Sub OnSequenceChanged(ByVal d As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
            Dim model As MotorVMModelGroupBase = DirectCast(d, MotorVMModelGroupBase)
            Dim oldValue As PresetSequence = DirectCast(e.OldValue, PresetSequence)
            Dim newValue As PresetSequence = DirectCast(e.NewValue, PresetSequence)
            model.OnSequenceChanged(oldValue, newValue)
        End Sub
        ''' <summary>
        ''' Empty here; a hook for derived classes.
        ''' </summary>
        Protected Overridable Sub OnSequenceChanged(ByVal oldValue As PresetSequence, ByVal newValue As PresetSequence)
        End Sub

    End Class
End Namespace
