' Wraps one LoadCell model and turns its readings and alarm flags into display-ready strings,
' colors, brushes and visibility values. The constructor subscribes to the model's
' PropertyChanged. The handler maps each model property name to the view-model properties computed
' from it, so bindings re-read only what changed. Every getter reads the model directly at call
' time and nothing is cached here. Numbers go through one shared format that keeps at most one
' decimal.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Media

Imports Zenletix.SpikemarkCore

Namespace ViewModels
Public Class LoadCellViewModel
    Inherits BaseViewModel

    Private _backingLoadCell As LoadCell

    Public Sub New(lc As LoadCell)
        MyBase.New(False)

        _backingLoadCell = lc

        AddHandler _backingLoadCell.PropertyChanged, AddressOf HandleBackingLoadCellPropertyChanged
    End Sub

    Public ReadOnly Property LoadCellUnits As String
        Get
            ' A disconnected cell shows no unit at all; otherwise any unit other than Kilograms is
            ' shown as pounds.
            If _backingLoadCell.IsConnected = False Then Return ""
            If _backingLoadCell.Units = Zenletix.SpikemarkCore.LoadCellUnits.Kilograms Then Return "kg"
            Return "lb"
        End Get
    End Property

    Public ReadOnly Property MotorIsOverweightFill As String
        Get
            Return ConvertBoolToColor(_backingLoadCell.MotorIsOverweight)
        End Get
    End Property

    Public ReadOnly Property MotorIsUnderweightFill As String
        Get
            Return ConvertBoolToColor(_backingLoadCell.MotorIsUnderweight)
        End Get
    End Property

    Public ReadOnly Property LoadCellState As String
        Get
            ' Any state not listed, including UNKNOWN, shows as Unknown.
            If _backingLoadCell.State = LoadCell.LoadCellStates.SAFE_WEIGHT Then Return "Safe Weight"
            If _backingLoadCell.State = LoadCell.LoadCellStates.UNDERWEIGHT Then Return "Underweight"
            If _backingLoadCell.State = LoadCell.LoadCellStates.OVERWEIGHT Then Return "Overweight"
            If _backingLoadCell.State = LoadCell.LoadCellStates.OVERRIDE_WEIGHT Then Return "Overriden"
            If _backingLoadCell.State = LoadCell.LoadCellStates.NO_ALARMS_CALIBRATE Then Return "Alarms Disabled"
            Return "Unknown"
        End Get
    End Property

    Public ReadOnly Property IsLoadCellConnected As Visibility
        Get
            ' Collapsed when the state is UNKNOWN or the raw reading is at or below
            ' LoadCell.NO_LOAD_CELL_VALUE, so either condition hides the indicator. Both State and
            ' RawValue notifications re-raise this property.
            If _backingLoadCell.State = LoadCell.LoadCellStates.UNKNOWN Then Return Visibility.Collapsed
            If _backingLoadCell.RawValue <= LoadCell.NO_LOAD_CELL_VALUE Then Return Visibility.Collapsed
            Return Visibility.Visible
        End Get
    End Property

    Public ReadOnly Property IsLoadCellAttached As Boolean
        Get
            ' Unlike IsLoadCellConnected, this ignores RawValue and only checks that a state is
            ' known.
            Return (_backingLoadCell.State <> LoadCell.LoadCellStates.UNKNOWN)
        End Get
    End Property

    Public ReadOnly Property CurrentWeight As String
        Get
            Return FormatDouble(_backingLoadCell.ScaledValue)
        End Get
    End Property

    Public ReadOnly Property PeakLoad As String
        Get
            Return FormatDouble(_backingLoadCell.PeakLoad)
        End Get
    End Property

    Public ReadOnly Property MinLoad As String
        Get
            Return FormatDouble(_backingLoadCell.MinimumLoad)
        End Get
    End Property

    Public ReadOnly Property UnderweightThreshold As String
        Get
            Return FormatDouble(_backingLoadCell.UnderweightThreshold)
        End Get
    End Property

    Public ReadOnly Property OverweightThreshold As String
        Get
            Return FormatDouble(_backingLoadCell.OverweightThreshold)
        End Get
    End Property

    Public ReadOnly Property AuxWeightThreshold As String
        Get
            Return FormatDouble(_backingLoadCell.AuxWeightThreshold)
        End Get
    End Property

    Public ReadOnly Property IsAuxWeightSafe As String
        Get
            If _backingLoadCell.AuxWeightSafe = True Then Return "Yes"
            Return "No"
        End Get
    End Property

    Public ReadOnly Property RunningAverage As String
        Get
            ' Applies the scaling line to the raw running average and rounds to four places before
            ' formatting. For example, factor 2, average 10.5 and offset 0.3 give 21.3, shown as
            ' "21.3".
            Return FormatDouble(Math.Round(_backingLoadCell.ScalingFactor * _backingLoadCell.RunningAverage + _backingLoadCell.OffsetFactor, 4, MidpointRounding.AwayFromZero))
        End Get
    End Property

    Public ReadOnly Property AlarmBrush As Brush
        Get
            Dim foundAppResource As Object

            ' The final branch runs only when AlarmsDisabled equals neither True nor False.
            ' FindResource throws if a key is missing from the application resources, and the cast
            ' requires a Brush.
            If _backingLoadCell.AlarmsDisabled = False Then
                foundAppResource = Application.Current.FindResource("AlarmOn")
                Return DirectCast(foundAppResource, Brush)
            ElseIf _backingLoadCell.AlarmsDisabled = True Then
                foundAppResource = Application.Current.FindResource("AlarmOff")
                Return DirectCast(foundAppResource, Brush)
            Else
                foundAppResource = Application.Current.FindResource("AlarmUnknown")
                Return DirectCast(foundAppResource, Brush)
            End If
        End Get
    End Property

    Public ReadOnly Property AlarmStatus As String
        Get
            If _backingLoadCell.AlarmsDisabled = False Then
                Return "On"
            ElseIf _backingLoadCell.AlarmsDisabled = True Then
                Return "Off"
            Else
                Return "Unknown"
            End If
        End Get
    End Property

    ''' <summary>
    ''' A Nothing argument makes both comparisons Nothing, which If treats as false, so true, false
    ''' and unknown each return their own ARGB color string.
    ''' </summary>
    Private Function ConvertBoolToColor(ByVal state As Boolean?) As String
        If state = True Then
            Return "#FF228B22"
        Else
            If state = False Then
                Return "#FFDC143C"
            Else
                Return "#FFA9A9A9"
            End If
        End If
    End Function

    Private Function FormatDouble(ByVal dbl As Double) As String
        ' Uses group separators, at least one integer digit and at most one rounded decimal:
        ' 1234.56 gives "1,234.6", 0.04 gives "0" and 5 gives "5".
        Return Format(dbl, "###,###,##0.#")
    End Function

    Private Sub HandleBackingLoadCellPropertyChanged(ByVal sender As Object, ByVal e As PropertyChangedEventArgs)
        ' Model names must match exactly, including the capital W in UnderWeightThreshold and
        ' OverWeightThreshold. A Nothing or empty PropertyName matches no line, so a whole-object
        ' notification refreshes nothing here. IsConnected, State and AlarmsDisabled each fan out
        ' to more than one view-model property.
        If e.PropertyName = "Units" Then Call NotifyPropertyChanged("LoadCellUnits")
        If e.PropertyName = "IsConnected" Then Call NotifyPropertyChanged("LoadCellUnits")
        If e.PropertyName = "MotorIsOverweight" Then Call NotifyPropertyChanged("MotorIsOverweightFill")
        If e.PropertyName = "MotorIsUnderweight" Then Call NotifyPropertyChanged("MotorIsUnderweightFill")
        If e.PropertyName = "State" Then Call NotifyPropertyChanged("LoadCellState")
        If e.PropertyName = "State" Then Call NotifyPropertyChanged("IsLoadCellConnected")
        If e.PropertyName = "State" Then Call NotifyPropertyChanged("IsLoadCellAttached")
        If e.PropertyName = "RawValue" Then Call NotifyPropertyChanged("IsLoadCellConnected")
        If e.PropertyName = "ScaledValue" Then Call NotifyPropertyChanged("CurrentWeight")
        If e.PropertyName = "IsConnected" Then Call NotifyPropertyChanged("CurrentWeight")
        If e.PropertyName = "PeakLoad" Then Call NotifyPropertyChanged("PeakLoad")
        If e.PropertyName = "MinimumLoad" Then Call NotifyPropertyChanged("MinLoad")
        If e.PropertyName = "AuxWeightThreshold" Then Call NotifyPropertyChanged("AuxWeightThreshold")
        If e.PropertyName = "UnderWeightThreshold" Then Call NotifyPropertyChanged("UnderweightThreshold")
        If e.PropertyName = "OverWeightThreshold" Then Call NotifyPropertyChanged("OverweightThreshold")
        If e.PropertyName = "AuxWeightSafe" Then Call NotifyPropertyChanged("IsAuxWeightSafe")
        If e.PropertyName = "AlarmsDisabled" Then Call NotifyPropertyChanged("AlarmBrush")
        If e.PropertyName = "AlarmsDisabled" Then Call NotifyPropertyChanged("AlarmStatus")
        If e.PropertyName = "RunningAverage" Then Call NotifyPropertyChanged("RunningAverage")
    End Sub
End Class
End Namespace
