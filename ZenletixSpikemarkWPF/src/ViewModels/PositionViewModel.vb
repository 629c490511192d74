' Adapts one Position model into string-based, bindable properties for a WPF position editor and
' exposes four encoder commands built around that same Position. Getters format model numbers for
' display. Editable setters accept either plain numbers or expressions that EquationSolver can
' evaluate, and then write the result back to the model. Change notifications from the Position
' are turned into notifications under this view model's own property names, so bound fields
' refresh whenever the model changes, whatever made the change.
Imports System.ComponentModel
Imports Zenletix.SpikemarkWPF.Commands.StagehandCommands
Imports Zenletix.SpikemarkCore
Imports Zenletix.SpikemarkCore.Auth.Aspects
Imports Zenletix.SpikemarkCore.EquationSolver
Imports System.Windows.Input

Namespace ViewModels
Public Class PositionViewModel
    Inherits BaseViewModel

    ''' <summary>
    ''' The single model instance that every property, command and the change handler work against;
    ''' it is fixed at construction.
    ''' </summary>
    Private ReadOnly _backingPosition As Position


    ''' <summary>
    ''' Each command receives the same Position, so commands and properties act on one shared model.
    ''' </summary>
    Public Sub New(ByVal pos As Position)
        MyBase.New(False)
        _backingPosition = pos

        ' Set up commands for encoder values

        AcceptStagehandEncoderValuesCommand = New AcceptStagehandEncoderValues(_backingPosition)

        AcceptSpikemarkEncoderValuesCommand = New AcceptSpikemarkEncoderValues(_backingPosition)

        ClearEncoderOffsetCommand = New ClearEncoderOffsetCommand(_backingPosition)

        ResetEncoderCommand = New ResetEncoderCommand(_backingPosition)

        ' Raise a property changed event to indicate the backing position


        NotifyPropertyChanged("BackingPosition")

        ' Wire for Backing Position changes

        AddHandler CType(_backingPosition, BaseComponent).PropertyChanged, AddressOf HandleBackingPositionPropertyChanged

    End Sub

    ''' <summary>
    ''' Exposed so bindings and callers can reach the model directly; the constructor raises its
    ''' change notification.
    ''' </summary>
    ReadOnly Property BackingPosition() As Position
        Get
            Return _backingPosition
        End Get
    End Property

    ''' <summary>
    ''' Shows the model's Value under a different name; the change handler maps "Value" to
    ''' "Current".
    ''' </summary>
    ReadOnly Property Current() As String
        Get
            Return FormatDoubleAsString(_backingPosition.Value)
        End Get
    End Property

    ReadOnly Property DesiredPosition() As String
        Get
            Return FormatDoubleAsString(_backingPosition.DesiredPosition)
        End Get
    End Property

    ReadOnly Property PositionSymbol() As String
        Get
            Return _backingPosition.Symbol
        End Get
    End Property

    ''' <summary>
    ''' The setter is tagged with AuthorizationAspect and the permission name "Max Fwd Position".
    ''' </summary>
    Property MaxForwardPosition() As String
        Get
            Return FormatDoubleAsString(_backingPosition.MaxForward)
        End Get
        <AuthorizationAspect(PermissionName:="Max Fwd Position")> Set(ByVal value As String)
            Dim toProcess As Double

            ' Plain numbers are parsed directly, and only text that fails to parse is sent to
            ' EquationSolver. A NaN result leaves the model untouched, so the binding keeps its
            ' old value.
            If Not Double.TryParse(value, toProcess) Then
                toProcess = EquationSolver.Solve(value)
                If Double.IsNaN(toProcess) Then Return
            End If

            _backingPosition.MaxForward = toProcess
        End Set
    End Property

    ReadOnly Property MaxForwardHelpText() As String
        Get
            ' The lower bound is the raw MinReverse. The upper bound is half of Int32.MaxValue
            ' (integer division) converted to user units, and each bound is followed by the unit
            ' symbol.
            Return String.Format("Must be between {0:N}{1} and {2:N}{3}", _backingPosition.MinReverse, PositionSymbol, _backingPosition.ConvertPositionToUserUnits(Int32.MaxValue \ 2), PositionSymbol)
        End Get
    End Property

    Property MinReversePosition() As String
        Get
            Return FormatDoubleAsString(_backingPosition.MinReverse)
        End Get
        <AuthorizationAspect(PermissionName:="Min Rev Position")> Set(value As String)
            Dim toProcess As Double

            ' Uses the same parse-then-solve rule as MaxForwardPosition, and invalid text is
            ' ignored.
            If Not Double.TryParse(value, toProcess) Then
                toProcess = EquationSolver.Solve(value)
                If Double.IsNaN(toProcess) Then Return
            End If

            _backingPosition.MinReverse = toProcess
        End Set
    End Property

    ReadOnly Property MinReverseHelpText() As String
        Get
            ' Mirrors MaxForwardHelpText. The lower bound is Int32.MinValue / 2 (floating
            ' division) converted to user units, and the upper bound is the current MaxForward.
            Return String.Format("Must be between {0:N}{1} and {2:N}{3}", _backingPosition.ConvertPositionToUserUnits(Int32.MinValue / 2), PositionSymbol, _backingPosition.MaxForward, PositionSymbol)
        End Get
    End Property

    Property Scale() As String
        Get
            ' Shows up to ten decimals with no forced zeros, so 2.5 shows as "2.5" and 3 as "3".
            Return Format(_backingPosition.Scale, "###,###,###,##0.##########")
        End Get
        <AuthorizationAspect(PermissionName:="Position Scale")> Set(ByVal value As String)
            Dim toProcess As Double

            ' Unlike the other setters, there is no equation fallback here, so text that is not a
            ' plain number is silently discarded.
            If Double.TryParse(value, toProcess) Then
                _backingPosition.Scale = toProcess
            End If
        End Set
    End Property

    Property TargetTolerance() As String
        Get
            ' Shows at least one and up to five decimals, so 3 shows as "3.0" and 0.123456 as
            ' "0.12346".
            Return Format(_backingPosition.Tolerance, "#0.0####")
        End Get
        <AuthorizationAspect(PermissionName:="Target Tolerance")> Set(ByVal value As String)
            Dim toProcess As Double

            ' Expressions are accepted, and a NaN result is dropped without writing to the model.
            If Not Double.TryParse(value, toProcess) Then
                toProcess = EquationSolver.Solve(value)
                If Double.IsNaN(toProcess) Then Return
            End If

            _backingPosition.Tolerance = toProcess
        End Set
    End Property

    Public Property MaxError() As String
        Get
            Return Format(_backingPosition.MaxError, "#0.0####")
        End Get
        <AuthorizationAspect(PermissionName:="Max Position Error")> Set(ByVal value As String)
            Dim toProcess As Double

            ' Uses the same parse-then-solve rule; the permission name is "Max Position Error".
            If Not Double.TryParse(value, toProcess) Then
                toProcess = EquationSolver.Solve(value)
                If Double.IsNaN(toProcess) Then Return
            End If

            _backingPosition.MaxError = toProcess
        End Set
    End Property

    Property LagTime() As String
        Get
            Return Format(_backingPosition.LagTime, "#0.0####")
        End Get
        <AuthorizationAspect(PermissionName:="Position Lag Time")> Set(ByVal value As String)
            Dim toProcess As Double

            ' Uses the same parse-then-solve rule; the permission name is "Position Lag Time".
            If Not Double.TryParse(value, toProcess) Then
                toProcess = EquationSolver.Solve(value)
                If Double.IsNaN(toProcess) Then Return
            End If

            _backingPosition.LagTime = toProcess
        End Set
    End Property

    Public ReadOnly Property ErrorLoaded() As String
        Get
            ' Turns the model's boolean into display text.
            If _backingPosition.ErrorLoaded Then
                Return "Yes"
            Else
                Return "No"
            End If
        End Get
    End Property

    Public ReadOnly Property PositionError() As String
        Get
            Return Format(_backingPosition.PositionError, "#0.0###")
        End Get
    End Property


    Public ReadOnly Property StagehandEncoderType As String
        Get
            ' The Stagehand and Spikemark encoder kinds come from two separate model flags, each
            ' shown as "Absolute" or "Incremental".
            If _backingPosition.StagehandIsAbsoluteEncoderValue Then
                Return "Absolute"
            Else
                Return "Incremental"
            End If
        End Get
    End Property


    Public ReadOnly Property SpikemarkEncoderType As String
        Get
            If _backingPosition.IsAbsoluteEncoder Then
                Return "Absolute"
            Else
                Return "Incremental"
            End If
        End Get
    End Property


    Public ReadOnly Property StagehandAbsoluteOffset As String
        Get
            Return Format(_backingPosition.StagehandEncoderOffsetValue, "###,###,##0.0#####")
        End Get
    End Property


    Public ReadOnly Property SpikemarkAbsoluteOffset As String
        Get
            Return Format(_backingPosition.AbsoluteEncoderOffset, "###,###,##0.0#####")
        End Get
    End Property


    Public Property AcceptStagehandEncoderValuesCommand As ICommand


    Public Property AcceptSpikemarkEncoderValuesCommand As ICommand


    Public Property ClearEncoderOffsetCommand As ICommand


    Public Property ResetEncoderCommand As ICommand


    ''' <summary>
    ''' Display peak position error
    ''' </summary>
    ''' <value>A string representing the peak position error</value>
    ''' <returns>A string representing the peak position error.</returns>
    ReadOnly Property PeakPositionError() As String
        Get
            ' Unlike PositionError, this value has the unit symbol appended.
            Return Format(_backingPosition.PeakPositionError, "#0.0###") & PositionSymbol
        End Get
    End Property

    ''' <summary>
    ''' Formats a double with appropriate decimal places
    ''' </summary>
    ''' <param name="dbl">The double to return as a string</param>
    ''' <returns>Appropriate representation as string</returns>
    Private Function FormatDoubleAsString(dbl As Double) As String
        ' Fewer decimals are used as the magnitude grows. For example, 1234.567 becomes
        ' "1,234.57", 12345.67 becomes "12,345.7", and 123456.7 becomes "123,457". The second test
        ' overrides the first for values above 99999.
        Dim useFormat As String = "###,###,###,##0.00"
        If Math.Abs(dbl) > 9999 Then
            useFormat = "###,###,###,##0.0"
        End If
        If Math.Abs(dbl) > 99999 Then
            useFormat = "###,###,###,##0"
        End If
        Return Format(dbl, useFormat)
    End Function

#Region "Event Handlers"

    ''' <summary>
    ''' Each model property name is translated into the view model property or properties that
    ''' depend on it. Names that differ must be kept in step with the getters above, or the bound
    ''' fields will stop refreshing.
    ''' </summary>
    Private Sub HandleBackingPositionPropertyChanged(ByVal sender As Object, ByVal e As PropertyChangedEventArgs)
        If e.PropertyName = "Value" Then
            NotifyPropertyChanged("Current")
        End If

        If e.PropertyName = "DesiredPosition" Then
            NotifyPropertyChanged("DesiredPosition")
        End If

        If e.PropertyName = "Scale" Then
            NotifyPropertyChanged("Scale")
        End If

        If e.PropertyName = "TargetTolerance" Then
            NotifyPropertyChanged("TargetTolerance")
        End If

        If e.PropertyName = "MaxError" Then
            NotifyPropertyChanged("MaxError")
        End If

        If e.PropertyName = "LagTime" Then
            NotifyPropertyChanged("LagTime")
        End If

        If e.PropertyName = "ErrorLoaded" Then
            NotifyPropertyChanged("ErrorLoaded")
        End If

        If e.PropertyName = "PositionError" Then
            NotifyPropertyChanged("PositionError")
        End If

        If e.PropertyName = "PeakPositionError" Then
            NotifyPropertyChanged("PeakPositionError")
        End If


        ' Model and view-model names differ here, so each encoder flag and offset is mapped
        ' explicitly.
        If e.PropertyName = "IsAbsoluteEncoder" Then
            NotifyPropertyChanged("SpikemarkEncoderType")
        End If


        If e.PropertyName = "StagehandIsAbsoluteEncoderValue" Then
            NotifyPropertyChanged("StagehandEncoderType")
        End If

        If e.PropertyName = "StagehandEncoderOffsetValue" Then
            NotifyPropertyChanged("StagehandAbsoluteOffset")
        End If

        If e.PropertyName = "AbsoluteEncoderOffset" Then
            NotifyPropertyChanged("SpikemarkAbsoluteOffset")
        End If

        ' Both help texts include PositionSymbol, so a change of units refreshes them as well.
        If e.PropertyName = "Units" Then
            NotifyPropertyChanged("PositionSymbol")
            NotifyPropertyChanged("MaxForwardHelpText")
            NotifyPropertyChanged("MinReverseHelpText")
        End If

        ' MinReverseHelpText reads MaxForward as its upper bound.
        If e.PropertyName = "MaxForward" Then
            NotifyPropertyChanged("MaxForwardPosition")
            NotifyPropertyChanged("MinReverseHelpText")
        End If

        ' Both help texts depend on MinReverse: it is the lower bound of MaxForwardHelpText and
        ' affects MinReverseHelpText through the shared range.
        If e.PropertyName = "MinReverse" Then
            NotifyPropertyChanged("MinReversePosition")
            NotifyPropertyChanged("MaxForwardHelpText")
            NotifyPropertyChanged("MinReverseHelpText")
        End If

        ' Both help texts convert limits with ConvertPositionToUserUnits, so they are refreshed
        ' when the scale changes.
        If e.PropertyName = "Scale" Then
            NotifyPropertyChanged("MaxForwardHelpText")
            NotifyPropertyChanged("MinReverseHelpText")
        End If

    End Sub

#End Region

End Class
End Namespace
