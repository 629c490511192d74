' Presents a group of SpikeVM objects as one editable item: setting Name, Value, Factor or Offset
' stores the value here, copies it to every spike in ChildSpikes, then raises a change
' notification. Value accepts either a plain number or text that EquationSolver.Solve can
' evaluate. The getters for the numeric properties return formatted strings rather than the stored
' text.
Imports Zenletix.SpikemarkCore.EquationSolver
Imports Zenletix.SpikemarkWPF.ViewModels
Imports Zenletix.SpikemarkWPF.ViewModels.Movements

Namespace Models
''' <summary>
''' Coordinates multiple spike VMs as one entity for aggregating them
''' </summary>
Public Class AggregateSpike
    Inherits BaseViewModel

    ''' <summary>
    ''' The seed's values are copied before the seed is added, so these setters loop over an empty
    ''' collection and do not write formatted strings back into the seed.
    ''' </summary>
    Public Sub New(ByVal seedSpike As SpikeVM)
        Me.New
        Me.Name = seedSpike.Name
        Me.Value = seedSpike.Value
        Me.Factor = seedSpike.Factor
        Me.Offset = seedSpike.Offset
        _SeedSpike = seedSpike
        Me.ChildSpikes.Add(seedSpike)
    End Sub

    Public Sub New()
        MyBase.New(False)
    End Sub

    ''' <summary>
    ''' Spikes added here later do not pick up the current values until the next time a property is
    ''' set.
    ''' </summary>
    Public Property ChildSpikes As New ObjectModel.ObservableCollection(Of SpikeVM)
    Dim _SeedSpike As SpikeVM
    Public ReadOnly Property SeedSpike As SpikeVM
        Get
            Return _SeedSpike
        End Get
    End Property

    Dim _name As String
    Public Property Name As String
        Get
            Return _name
        End Get
        Set(value As String)
            _name = value
            For Each spike In Me.ChildSpikes
                spike.Name = Me.Name
            Next
            NotifyPropertyChanged("Name")
        End Set
    End Property

    Dim _value As String
    Public Property Value As String
        Get
            Dim returnedValue As Double = 0.0
            Double.TryParse(_value, returnedValue)
            ' Unparseable or empty text reads as 0, giving "0.0". Stored "1234.567" reads as
            ' "1,234.57", and "3" reads as "3.0".
            Return String.Format("{0:###,###,##0.0#}", returnedValue)
        End Get
        Set(ByVal value As String)
            Dim buf As Double
            ' Text that is not a number is passed to the solver. A NaN result leaves the value
            ' unchanged and raises no notification.
            If Not Double.TryParse(value, buf) Then
                buf = EquationSolver.Solve(value)
                If Double.IsNaN(buf) Then
                    Exit Property
                End If
            End If

            ' Stores the computed number converted to text, so expression input is not kept.
            _value = buf
            For Each spike In Me.ChildSpikes
                spike.Value = _value
            Next
            NotifyPropertyChanged("Value")
        End Set
    End Property

    Dim _factor As String
    Public Property Factor As String
        Get
            Dim returnedValue As Double = 0.0
            Double.TryParse(_factor, returnedValue)
            Return String.Format("{0:###,###,##0.0#}", returnedValue)
        End Get
        Set(ByVal value As String)
            Dim buf As Double
            ' Non-numeric input is ignored silently. Unlike Value, the raw input text is stored.
            If Double.TryParse(value, buf) Then
                _factor = value
                For Each spike In Me.ChildSpikes
                    spike.Factor = _factor
                Next
                NotifyPropertyChanged("Factor")
            End If
        End Set
    End Property

    Dim _offset As String
    Public Property Offset As String
        Get
            Dim returnedValue As Double = 0.0
            Double.TryParse(_offset, returnedValue)
            Return String.Format("{0:###,###,##0.0#}", returnedValue)
        End Get
        Set(ByVal value As String)
            Dim buf As Double
            ' Follows the same rule as Factor: only text that parses as a Double is accepted and
            ' passed on.
            If Double.TryParse(value, buf) Then
                _offset = value
                For Each spike In Me.ChildSpikes
                    spike.Offset = _offset
                Next
                NotifyPropertyChanged("Offset")
            End If
        End Set
    End Property
End Class
End Namespace
