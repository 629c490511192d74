' Lets the user edit a motor's load-cell scaling, offset and weight thresholds, and preview the
' result before committing it. The constructor copies the load cell's current values into editable
' properties, subscribes to the load cell's change notifications and binds the window to itself. A
' raw-value change refreshes both the current and the previewed scaled readings, while an edit to
' scale or offset refreshes only the preview. Edits reach the load cell only through the Update
' button. The scaling wizard can prefill scale and offset, and closing the window removes the
' subscription.
Imports Zenletix.SpikemarkWPF.Commands.StagehandCommands
Imports Zenletix.SpikemarkWPF.ViewModels
Imports Zenletix.SpikemarkCore
Imports System.ComponentModel 'used for INotifyPropertyChanged
Imports System.Windows

Class LoadCellConfigWindow
    Implements INotifyPropertyChanged

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Private _motor As SpikemarkCore.Motor

    Private _AcceptStagehandLoadCellConfigCmd As AcceptStagehandLoadCellConfig
    Private _Units As SpikemarkCore.LoadCellUnits

    Private _newScalingFactor As Double
    Private _newOffsetFactor As Double
    Private _newUnderweightThreshold As Double
    Private _newOverweightThreshold As Double
    Private _newAuxWeightThreshold As Double

    Sub New(motor As Motor, selectionManager As IStagehandSelectionManager)
        ' This call is required by the designer.
        InitializeComponent()
        ' Add any initialization after the InitializeComponent() call.
        _motor = motor
        ' Units are copied once and never refreshed afterwards, since only RawValue changes are
        ' watched below.
        _Units = _motor.LoadCell.Units
        NewScalingFactor = _motor.LoadCell.ScalingFactor
        NewOffsetFactor = _motor.LoadCell.OffsetFactor
        NewUnderweightThreshold = _motor.LoadCell.UnderweightThreshold
        NewOverweightThreshold = _motor.LoadCell.OverweightThreshold
        NewAuxWeightThreshold = _motor.LoadCell.AuxWeightThreshold

        ' Without the matching RemoveHandler in OnClosed, the load cell would keep a reference to
        ' this window and keep raising preview notifications after it closes.
        AddHandler _motor.LoadCell.PropertyChanged, AddressOf HandleLoadCellPropertyChanged


        AcceptStagehandLoadCellConfigCmd = New AcceptStagehandLoadCellConfig(selectionManager)

        ' The window is its own binding source, so the NotifyPropertyChanged calls below reach its
        ' bindings.
        Me.DataContext = Me
    End Sub

    ReadOnly Property Motor As SpikemarkCore.Motor
        Get
            Return _motor
        End Get
    End Property

    Property AcceptStagehandLoadCellConfigCmd As AcceptStagehandLoadCellConfig
        Get
            Return _AcceptStagehandLoadCellConfigCmd
        End Get
        Set(ByVal value As AcceptStagehandLoadCellConfig)
            _AcceptStagehandLoadCellConfigCmd = value
        End Set
    End Property

    ReadOnly Property Units As SpikemarkCore.LoadCellUnits
        Get
            Return _Units
        End Get
    End Property

    ReadOnly Property CurrentScaledValue() As Double
        Get
            Return _motor.LoadCell.ScaledValue
        End Get
    End Property

    ReadOnly Property NewScaledValue() As Double
        Get
            ' Previews the reading with the unsaved factors: scale 0.5, raw 1000 and offset 2 give
            ' 502. Rounding to four places with midpoints away from zero turns 1.23456 into
            ' 1.2346.
            Dim unroundedValue = NewScalingFactor * _motor.LoadCell.RawValue + NewOffsetFactor
            Return Math.Round(unroundedValue, 4, MidpointRounding.AwayFromZero)
        End Get
    End Property

    Property NewScalingFactor() As Double
        Get
            Return _newScalingFactor
        End Get
        Set(value As Double)
            _newScalingFactor = value
            NotifyPropertyChanged("NewScalingFactor")
            ' NewScaledValue depends on this factor, so its binding must be refreshed as well.
            NotifyPropertyChanged("NewScaledValue")
        End Set
    End Property

    Property NewOffsetFactor() As Double
        Get
            Return _newOffsetFactor
        End Get
        Set(value As Double)
            _newOffsetFactor = value
            NotifyPropertyChanged("NewOffsetFactor")
            NotifyPropertyChanged("NewScaledValue")
        End Set
    End Property

    Property NewUnderweightThreshold() As Double
        Get
            Return _newUnderweightThreshold
        End Get
        Set(value As Double)
            _newUnderweightThreshold = value
            NotifyPropertyChanged("NewUnderweightThreshold")
        End Set
    End Property

    Property NewOverweightThreshold() As Double
        Get
            Return _newOverweightThreshold
        End Get
        Set(value As Double)
            _newOverweightThreshold = value
            NotifyPropertyChanged("NewOverweightThreshold")
        End Set
    End Property

    Property NewAuxWeightThreshold() As Double
        Get
            Return _newAuxWeightThreshold
        End Get
        Set(value As Double)
            _newAuxWeightThreshold = value
            NotifyPropertyChanged("NewAuxWeightThreshold")
        End Set
    End Property

    Private Sub HandleLoadCellPropertyChanged(sender As Object, e As ComponentModel.PropertyChangedEventArgs)
        ' Only raw readings change the two scaled values, so other load-cell properties are
        ' ignored here.
        If e.PropertyName = "RawValue" Then
            NotifyPropertyChanged("NewScaledValue")
            NotifyPropertyChanged("CurrentScaledValue")
        End If

    End Sub

    Private Sub AcceptStagehandValuesBtn_Click(sender As Object, e As RoutedEventArgs)
        ' The window closes whether or not the command could run.
        If AcceptStagehandLoadCellConfigCmd.CanExecute(Nothing) Then
            AcceptStagehandLoadCellConfigCmd.Execute(Nothing)
        End If

        Close()
    End Sub

    Private Sub UpdateValues_Click(sender As Object, e As RoutedEventArgs)
        ' Only this path writes the edited values back to the load cell; closing the window any
        ' other way discards them.
        Motor.LoadCell.ChangeValues(NewScalingFactor, NewOffsetFactor, NewUnderweightThreshold, NewOverweightThreshold, NewAuxWeightThreshold)
        Close()
    End Sub

    Private Sub NotifyPropertyChanged(ByVal propName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
    End Sub

    Protected Overrides Sub OnClosed(e As System.EventArgs)
        RemoveHandler _motor.LoadCell.PropertyChanged, AddressOf HandleLoadCellPropertyChanged
        MyBase.OnClosed(e)
    End Sub

    Private Sub ScaleWizard_Click(sender As Object, e As RoutedEventArgs)
        Dim scalingWizard = New LoadCellScalingWizard(_motor)
        If scalingWizard.ShowDialog Then
            ' ShowDialog gives True only when the wizard saved a scale, so cancelling leaves these
            ' fields unchanged. Scale keeps 12 places because it multiplies raw counts:
            ' 0.000123456789 rounded to four places would become 0.0001.
            NewScalingFactor = Math.Round(scalingWizard.NewScale.Item1, 12, MidpointRounding.AwayFromZero)
            NewOffsetFactor = Math.Round(scalingWizard.NewScale.Item2, 4, MidpointRounding.AwayFromZero)
        End If
    End Sub
End Class
