' Lets the view edit one spike: name, value, factor and offset pass straight through to the
' backing Spike. The spike type is read from the runtime type of its value strategy. Setting a new
' type swaps in a new strategy that inherits the old value, factor and offset. Enabled flags for
' each field follow the type. Spike change events are re-raised under the matching view-model
' names, and DisplayValue accepts either a number or an expression for EquationSolver.
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports Zenletix.SpikemarkCore
Imports Zenletix.SpikemarkCore.Spikes
Imports System.Windows
Imports Zenletix.SpikemarkCore.EquationSolver

Namespace ViewModels.Movements
    Public Class SpikeVM
        Inherits BaseViewModel

        Private _spikeTypeNames As ObservableCollection(Of KeyValuePair(Of SpikeType, String))
        ''' <summary>
        ''' Public read-only field set once in the constructor; every pass-through property reads
        ''' and writes it directly.
        ''' </summary>
        Public ReadOnly BackingSpike As Spike

        Public Sub New(spike As Spike)
            ' Passes Nothing for both providers, so any non-simple strategy created later through
            ' Type receives Nothing providers unless the properties are set first.
            Me.New(spike, Nothing, Nothing)
        End Sub

        Public Sub New(spike As Spike, positionValueProvider As IPositionValueProvider, motionParameterProvider As IMotionParameterProvider)
            MyBase.New

            BackingSpike = spike
            ' The handler is attached before the providers are stored and the type list is built,
            ' so spike events from then on are forwarded.
            AddHandler BackingSpike.PropertyChanged, AddressOf HandleSpikePropertyChanged
            Me.PositionValueProvider = positionValueProvider
            Me.MotionParameterProvider = motionParameterProvider
            BuildSpikeTypeNames()
        End Sub

        Public Property Name As String
            Get
                Return BackingSpike.Name
            End Get
            Set(value As String)
                BackingSpike.Name = value
            End Set
        End Property

        Public Property Value As Double
            Get
                Return BackingSpike.Value
            End Get
            Set(value As Double)
                BackingSpike.Value = value

            End Set
        End Property

        Public Property DisplayValue As String
            Get
                ' Returns the Double converted to text by VB, using the current culture.
                Return BackingSpike.Value
            End Get
            Set(value As String)
                Dim newVal As Double
                ' Plain numbers, such as 12.5, are parsed directly using the current culture. Any
                ' other text goes to EquationSolver.Solve, and a NaN result leaves the value
                ' unchanged without raising any notification.
                Dim parseOK = Double.TryParse(value, newVal)

                If (Not parseOK) Then
                    newVal = EquationSolver.Solve(value)
                    If (Double.IsNaN(newVal)) Then Exit Property

                End If

                ' Goes through the Value setter to the spike. DisplayValue is raised here because
                ' the spike handler only re-raises Value.
                Me.Value = newVal
                NotifyPropertyChanged("DisplayValue")
            End Set
        End Property

        Public ReadOnly Property ValueIsEnabled As Boolean
            Get
                ' Only a Simple spike takes a typed value.
                If Type = SpikeType.Simple Then Return True
                Return False
            End Get
        End Property

        Public Property Factor As Double
            Get
                Return BackingSpike.Factor
            End Get
            Set(value As Double)
                BackingSpike.Factor = value
            End Set
        End Property

        Public ReadOnly Property FactorIsEnabled As Boolean
            Get
                ' Factor applies only to the three nearest-multiple kinds; Simple and Increment
                ' disable it.
                If Type = SpikeType.Simple Then Return False
                If Type = SpikeType.Increment Then Return False
                Return True
            End Get
        End Property

        Public Property Offset As Double
            Get
                Return BackingSpike.Offset
            End Get
            Set(value As Double)
                BackingSpike.Offset = value
            End Set
        End Property

        Public ReadOnly Property OffsetIsEnabled As Boolean
            Get
                ' Every kind except Simple uses an offset.
                If Type = SpikeType.Simple Then Return False
                Return True
            End Get
        End Property

        Public Property Type As SpikeType
            Get
                ' Matches the exact runtime type, so a subclass of a listed strategy matches no
                ' case. An unmatched strategy falls out of the Select, and the getter then returns
                ' SpikeType's zero value.
                Select Case BackingSpike.ValueStrategy.GetType()
                    Case GetType(IncrementValueStrategy)
                        Return SpikeType.Increment
                    Case GetType(NearestMultipleValueStrategy)
                        Return SpikeType.NearestMultiple
                    Case GetType(NearestForwardMultipleValueStrategy)
                        Return SpikeType.NearestFwdMultiple
                    Case GetType(NearestReverseMultipleValueStrategy)
                        Return SpikeType.NearestRevMultiple
                    Case GetType(SimpleValueStrategy)
                        Return SpikeType.Simple
                End Select
            End Get
            Set(value As SpikeType)
                ' Choosing the current type again keeps the existing strategy and the providers it
                ' already holds.
                If (value <> Type) Then
                    ' The old strategy is kept so that its value, factor and offset can be copied
                    ' onto the new one. An unlisted type assigns nothing, and the copy then writes
                    ' the strategy's own values back onto itself.
                    Dim currentSpike As SpikeValueStrategy = BackingSpike.ValueStrategy
                    Select Case value
                        Case SpikeType.Simple
                            BackingSpike.ValueStrategy = New SimpleValueStrategy
                        Case SpikeType.Increment
                            ' Non-simple strategies take the providers as they are at this moment;
                            ' later changes to the provider properties do not reach a strategy
                            ' that already exists.
                            BackingSpike.ValueStrategy = New IncrementValueStrategy(PositionValueProvider, MotionParameterProvider)
                        Case SpikeType.NearestMultiple
                            BackingSpike.ValueStrategy = New NearestMultipleValueStrategy(PositionValueProvider, MotionParameterProvider)
                        Case SpikeType.NearestFwdMultiple
                            BackingSpike.ValueStrategy = New NearestForwardMultipleValueStrategy(PositionValueProvider, MotionParameterProvider)
                        Case SpikeType.NearestRevMultiple
                            BackingSpike.ValueStrategy = New NearestReverseMultipleValueStrategy(PositionValueProvider, MotionParameterProvider)
                    End Select

                    BackingSpike.ValueStrategy.Value = currentSpike.Value
                    BackingSpike.ValueStrategy.Factor = currentSpike.Factor
                    BackingSpike.ValueStrategy.Offset = currentSpike.Offset

                    ' Type itself is not raised here; the spike handler raises Type, along with
                    ' these flags, when the spike reports ValueStrategy.
                    NotifyPropertyChanged("TypeIcon")
                    NotifyPropertyChanged("OffsetIsEnabled")
                    NotifyPropertyChanged("FactorIsEnabled")
                    NotifyPropertyChanged("ValueIsEnabled")
                End If
            End Set
        End Property

        Public ReadOnly Property SpikeTypeNames() As ObservableCollection(Of KeyValuePair(Of SpikeType, String))
            Get
                Return _spikeTypeNames
            End Get
        End Property

        Public ReadOnly Property TypeIcon As String
            Get
                ' One symbol per kind; Case Else returns an empty string, which covers the zero
                ' value that the Type getter can return.
                Select Case Type
                    Case SpikeType.Simple
                        Return "="
                    Case SpikeType.Increment
                        Return "+"
                    Case SpikeType.NearestMultiple
                        Return "↔"
                    Case SpikeType.NearestFwdMultiple
                        Return "→"
                    Case SpikeType.NearestRevMultiple
                        Return "←"
                    Case Else
                        Return ""
                End Select
            End Get
        End Property

        ''' <summary>
        ''' Read only when Type creates a new strategy.
        ''' </summary>
        Public Property PositionValueProvider As IPositionValueProvider
        Public Property MotionParameterProvider As IMotionParameterProvider


#Region "Event Handlers"

        ''' <summary>
        ''' Each spike property is forwarded under the same name, except ValueStrategy, which fans
        ''' out to Type, TypeIcon and the three enabled flags.
        ''' </summary>
        Private Sub HandleSpikePropertyChanged(sender As Object, ByVal e As System.ComponentModel.PropertyChangedEventArgs)
            If (e.PropertyName = "Name") Then
                NotifyPropertyChanged("Name")
            End If
            If (e.PropertyName = "Value") Then
                NotifyPropertyChanged("Value")
            End If
            If (e.PropertyName = "ValueStrategy") Then
                NotifyPropertyChanged("Type")
                NotifyPropertyChanged("TypeIcon")
                NotifyPropertyChanged("ValueIsEnabled")
                NotifyPropertyChanged("FactorIsEnabled")
                NotifyPropertyChanged("OffsetIsEnabled")
            End If
            If (e.PropertyName = "Factor") Then
                NotifyPropertyChanged("Factor")
            End If
            If (e.PropertyName = "Offset") Then
                NotifyPropertyChanged("Offset")
            End If
        End Sub

        Private Sub BuildSpikeTypeNames()
            ' Built once in the constructor; the order added here is the order in which the kinds
            ' are listed.
            _spikeTypeNames = New ObservableCollection(Of KeyValuePair(Of SpikeType, String))
            _spikeTypeNames.Add(New KeyValuePair(Of SpikeType, String)(SpikeType.Simple, "Simple"))
            _spikeTypeNames.Add(New KeyValuePair(Of SpikeType, String)(SpikeType.Increment, "Increment"))
            _spikeTypeNames.Add(New KeyValuePair(Of SpikeType, String)(SpikeType.NearestMultiple, "Nearest Multiple"))
            _spikeTypeNames.Add(New KeyValuePair(Of SpikeType, String)(SpikeType.NearestFwdMultiple, "Nearest Forward Multiple"))
            _spikeTypeNames.Add(New KeyValuePair(Of SpikeType, String)(SpikeType.NearestRevMultiple, "Nearest Reverse Multiple"))
            NotifyPropertyChanged("SpikeTypeNames")
        End Sub

#End Region

    End Class

End Namespace
