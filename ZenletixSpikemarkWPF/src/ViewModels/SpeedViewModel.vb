' Presents one Speed model to the view as formatted strings and writes edits back to it as
' doubles. Each editable setter first tries a plain number and then falls back to
' EquationSolver.Solve. A NaN result leaves the model unchanged. The setters raise no
' notifications themselves. Instead, the model's PropertyChanged events are translated by
' HandleBackingSpeedPropertyChanged into this VM's property names, which is how edits and live
' values reach the view. Editable properties carry AuthorizationAspect permissions, and the SLZ
' commands are created here for the view to bind.
Imports System.Windows
Imports System.Windows.Input
Imports Zenletix.SpikemarkCore
Imports Zenletix.SpikemarkCore.EquationSolver
Imports Zenletix.SpikemarkWPF.Commands.StagehandCommands

Namespace ViewModels
    Public Class SpeedViewModel
        Inherits SecuredBaseViewModel

        ''' <summary>
        ''' These two commands are built at field initialization and need no model. The two accept
        ''' commands below need the Stagehand, so they wait for the constructor.
        ''' </summary>
        Private _UpdateSLZCmd As ICommand = New UpdateSLZPramsCommand
        Private _ConfigureSLZCmd As ICommand = New ConfigureSLZCommand
        Private _AcceptSpikemarkSLZParamsCmd As ICommand
        Private _AcceptStagehandSLZParamsCmd As ICommand

        Public ReadOnly Property UpdateSLZCmd As ICommand
            Get
                Return _UpdateSLZCmd
            End Get
        End Property

        Public ReadOnly Property ConfigureSLZCmd As ICommand
            Get
                Return _ConfigureSLZCmd
            End Get
        End Property

        Public ReadOnly Property AcceptSpikemarkSLZParamsCmd As ICommand
            Get
                Return _AcceptSpikemarkSLZParamsCmd
            End Get
        End Property

        Public ReadOnly Property AcceptStagehandSLZParamsCmd As ICommand
            Get
                Return _AcceptStagehandSLZParamsCmd
            End Get
        End Property

        Private _backingSpeed As Speed
        Public ReadOnly Property BackingSpeed As Speed
            Get
                Return _backingSpeed
            End Get
        End Property

        Public Sub New(spd As Speed)
            ' Must be assigned first, because the accept commands are built from
            ' _backingSpeed.Stagehand.
            _backingSpeed = spd

            _AcceptSpikemarkSLZParamsCmd = New AcceptSpikemarkSLZParamsCommand(_backingSpeed.Stagehand)
            _AcceptStagehandSLZParamsCmd = New AcceptStagehandSLZParamsCommand(_backingSpeed.Stagehand)

            ' The handler is reached through BaseComponent's PropertyChanged. It is the only path
            ' by which model changes, including edits made through the setters here, refresh the
            ' view.
            AddHandler DirectCast(_backingSpeed, BaseComponent).PropertyChanged, AddressOf HandleBackingSpeedPropertyChanged
        End Sub

        ''' <summary>
        ''' Shared by the editable and stagehand properties: group separators, at least one integer
        ''' digit, up to three decimals with trailing zeros dropped. For example, 1234.5 gives
        ''' "1,234.5" and 0.5 gives "0.5".
        ''' </summary>
        Private Function FormatSpeedAsString(dbl As Double) As String
            Return Format(dbl, "###,##0.###")
        End Function

        Public ReadOnly Property Current
            Get
                ' Unlike FormatSpeedAsString, this always shows two decimals, so 1234.5 gives
                ' "1,234.50" and 0 gives "0.00".
                Return Format(_backingSpeed.Value, "###,###,##0.00")
            End Get
        End Property

        Public ReadOnly Property CommandedSpeed
            Get
                ' Same fixed two-decimal format as Current. This shows the requested speed rather
                ' than the measured value.
                Return Format(_backingSpeed.DesiredSpeed, "###,###,##0.00")
            End Get
        End Property

        Public ReadOnly Property CommandedAcceleration
            Get
                Return Format(_backingSpeed.DesiredAcceleration, "###,###,##0.00")
            End Get
        End Property

        ''' <summary>
        ''' Gated by the "Max Speed" permission. Visibility and enabled state come from
        ''' MaxVisibility and MaxEnabled.
        ''' </summary>
        <Zenletix.SpikemarkCore.Auth.Aspects.AuthorizationAspect(PermissionName:="Max Speed")>
        Public Property Max As String
            Get
                Return FormatSpeedAsString(_backingSpeed.Max)
            End Get
            Set(value As String)
                Dim dbl As Double
                ' Text that does not parse as a number, such as an expression, is handed to
                ' EquationSolver.Solve. A NaN result exits without touching the model, so the
                ' field keeps its last good value.
                If Not Double.TryParse(value, dbl) Then
                    dbl = EquationSolver.Solve(value)
                    If Double.IsNaN(dbl) Then Exit Property
                End If
                ' No notification is raised here. The view shows the new value only when Speed
                ' raises PropertyChanged for Max.
                _backingSpeed.Max = dbl
            End Set
        End Property
        Public ReadOnly Property MaxVisibility As Visibility
            Get
                ' The base class is asked by the name of Max, the property that carries the "Max
                ' Speed" permission attribute.
                Return GetVisibilityForProperty(NameOf(Max))
            End Get
        End Property
        Public ReadOnly Property MaxEnabled As Boolean
            Get
                Return GetEnabledStateForProperty(NameOf(Max))
            End Get
        End Property

        ''' <summary>
        ''' Parsed and written back the same way as Max, under the "Default Speed" permission. The
        ''' view refresh comes through the DefaultValue change on the model.
        ''' </summary>
        <Zenletix.SpikemarkCore.Auth.Aspects.AuthorizationAspect(PermissionName:="Default Speed")>
        Public Property DefaultSpeed As String
            Get
                Return FormatSpeedAsString(_backingSpeed.DefaultValue)
            End Get
            Set(value As String)
                Dim dbl As Double
                If Not Double.TryParse(value, dbl) Then
                    dbl = EquationSolver.Solve(value)
                    If Double.IsNaN(dbl) Then Exit Property
                End If
                _backingSpeed.DefaultValue = dbl
            End Set
        End Property

        ''' <summary>
        ''' Same parse-and-write rule as Max, under the "Default Accel" permission. It maps to
        ''' DefaultAccel.
        ''' </summary>
        <Zenletix.SpikemarkCore.Auth.Aspects.AuthorizationAspect(PermissionName:="Default Accel")>
        Public Property DefaultAcceleration As String
            Get
                Return FormatSpeedAsString(_backingSpeed.DefaultAccel)
            End Get
            Set(value As String)
                Dim dbl As Double
                If Not Double.TryParse(value, dbl) Then
                    dbl = EquationSolver.Solve(value)
                    If Double.IsNaN(dbl) Then Exit Property
                End If
                _backingSpeed.DefaultAccel = dbl
            End Set
        End Property

        ''' <summary>
        ''' Same parse-and-write rule as Max, under the "Default Decel" permission. It maps to
        ''' DefaultDecel.
        ''' </summary>
        <Zenletix.SpikemarkCore.Auth.Aspects.AuthorizationAspect(PermissionName:="Default Decel")>
        Public Property DefaultDeceleration As String
            Get
                Return FormatSpeedAsString(_backingSpeed.DefaultDecel)
            End Get
            Set(value As String)
                Dim dbl As Double
                If Not Double.TryParse(value, dbl) Then
                    dbl = EquationSolver.Solve(value)
                    If Double.IsNaN(dbl) Then Exit Property
                End If
                _backingSpeed.DefaultDecel = dbl
            End Set
        End Property

        ''' <summary>
        ''' The value is stored as typed and shown with the plain number format, not the percent
        ''' format. For example, entering 50 stores 50 and displays "50".
        ''' </summary>
        <Zenletix.SpikemarkCore.Auth.Aspects.AuthorizationAspect(PermissionName:="Max Jog Percent")>
        Public Property MaxJogPercent As String
            Get
                Return FormatSpeedAsString(_backingSpeed.MaxJoggingPercentage)
            End Get
            Set(value As String)
                Dim dbl As Double
                If Not Double.TryParse(value, dbl) Then
                    dbl = EquationSolver.Solve(value)
                    If Double.IsNaN(dbl) Then Exit Property
                End If
                _backingSpeed.MaxJoggingPercentage = dbl
            End Set
        End Property


        ''' <summary>
        ''' Same rule as MaxJogPercent, under its own "Min Jog Percent" permission. Nothing here
        ''' checks it against the maximum.
        ''' </summary>
        <Zenletix.SpikemarkCore.Auth.Aspects.AuthorizationAspect(PermissionName:="Min Jog Percent")>
        Public Property MinJogPercent As String
            Get
                Return FormatSpeedAsString(_backingSpeed.MinJoggingPercentage)
            End Get
            Set(value As String)
                Dim dbl As Double
                If Not Double.TryParse(value, dbl) Then
                    dbl = EquationSolver.Solve(value)
                    If Double.IsNaN(dbl) Then Exit Property
                End If
                _backingSpeed.MinJoggingPercentage = dbl
            End Set
        End Property

        Public ReadOnly Property MotorCommand As String
            Get
                ' The % in the format multiplies by 100, so a model value of 0.456 shows as
                ' "45.6%" and 1 shows as "100%".
                Return Format(_backingSpeed.MotorCommand, "##0.##%")
            End Get
        End Property

        ''' <summary>
        ''' All four editable SLZ properties share the single "Configure SLZ Params" permission.
        ''' Each uses the same parse rule as Max.
        ''' </summary>
        <Zenletix.SpikemarkCore.Auth.Aspects.AuthorizationAspect(PermissionName:="Configure SLZ Params")>
        Public Property ForwardSLZSpeed As String
            Get
                Return FormatSpeedAsString(_backingSpeed.ForwardSLZSpeed)
            End Get
            Set(value As String)
                Dim dbl As Double
                If Not Double.TryParse(value, dbl) Then
                    dbl = EquationSolver.Solve(value)
                    If Double.IsNaN(dbl) Then Exit Property
                End If
                _backingSpeed.ForwardSLZSpeed = dbl
            End Set
        End Property

        <Zenletix.SpikemarkCore.Auth.Aspects.AuthorizationAspect(PermissionName:="Configure SLZ Params")>
        Public Property ForwardSLZPosition As String
            Get
                ' Although this is a position, it is formatted with FormatSpeedAsString like the
                ' speeds, so 12.3456 shows as "12.346".
                Return FormatSpeedAsString(_backingSpeed.ForwardSLZPosition)
            End Get
            Set(value As String)
                Dim dbl As Double
                If Not Double.TryParse(value, dbl) Then
                    dbl = EquationSolver.Solve(value)
                    If Double.IsNaN(dbl) Then Exit Property
                End If
                _backingSpeed.ForwardSLZPosition = dbl
            End Set
        End Property

        <Zenletix.SpikemarkCore.Auth.Aspects.AuthorizationAspect(PermissionName:="Configure SLZ Params")>
        Public Property ReverseSLZSpeed As String
            Get
                ' The reverse pair mirrors the forward pair, writing to ReverseSLZSpeed and
                ' ReverseSLZPosition on the model.
                Return FormatSpeedAsString(_backingSpeed.ReverseSLZSpeed)
            End Get
            Set(value As String)
                Dim dbl As Double
                If Not Double.TryParse(value, dbl) Then
                    dbl = EquationSolver.Solve(value)
                    If Double.IsNaN(dbl) Then Exit Property
                End If
                _backingSpeed.ReverseSLZSpeed = dbl
            End Set
        End Property

        <Zenletix.SpikemarkCore.Auth.Aspects.AuthorizationAspect(PermissionName:="Configure SLZ Params")>
        Public Property ReverseSLZPosition As String
            Get
                Return FormatSpeedAsString(_backingSpeed.ReverseSLZPosition)
            End Get
            Set(value As String)
                Dim dbl As Double
                If Not Double.TryParse(value, dbl) Then
                    dbl = EquationSolver.Solve(value)
                    If Double.IsNaN(dbl) Then Exit Property
                End If
                _backingSpeed.ReverseSLZPosition = dbl
            End Set
        End Property

        ''' <summary>
        ''' These four have no setters. They show the Speed model's Stagehand* SLZ values beside the
        ''' editable ones and refresh only through the handler.
        ''' </summary>
        Public ReadOnly Property StagehandForwardSLZSpeed As String
            Get
                Return FormatSpeedAsString(_backingSpeed.StagehandFwdSLZSpeed)
            End Get
        End Property

        Public ReadOnly Property StagehandForwardSLZPosition As String
            Get
                Return FormatSpeedAsString(_backingSpeed.StagehandFwdSLZPosition)
            End Get
        End Property

        Public ReadOnly Property StagehandReverseSLZSpeed As String
            Get
                Return FormatSpeedAsString(_backingSpeed.StagehandRevSLZSpeed)
            End Get
        End Property

        Public ReadOnly Property StagehandReverseSLZPosition As String
            Get
                Return FormatSpeedAsString(_backingSpeed.StagehandRevSLZPosition)
            End Get
        End Property

#Region " Current Position "
        Private _positionSymbol As String
        ''' <summary>
        ''' Pure view state with no link to Speed. The setter notifies on every assignment, even
        ''' when the value is unchanged.
        ''' </summary>
        Public Property PositionSymbol As String
            Get
                Return _positionSymbol
            End Get
            Set(value As String)
                _positionSymbol = value
                NotifyPropertyChanged(NameOf(PositionSymbol))
            End Set
        End Property
#End Region

        Private Sub HandleBackingSpeedPropertyChanged(sender As Object, e As ComponentModel.PropertyChangedEventArgs)
            ' NameOf on a member of _backingSpeed yields just the member name, such as "Value",
            ' which is then mapped to this VM's name, such as Current.
            If e.PropertyName = NameOf(_backingSpeed.Value) Then
                NotifyPropertyChanged(NameOf(Current))
            End If
            If e.PropertyName = NameOf(_backingSpeed.DesiredSpeed) Then
                NotifyPropertyChanged(NameOf(CommandedSpeed))
            End If
            If e.PropertyName = NameOf(_backingSpeed.DesiredAcceleration) Then
                NotifyPropertyChanged(NameOf(CommandedAcceleration))
            End If
            If e.PropertyName = NameOf(_backingSpeed.Max) Then
                NotifyPropertyChanged(NameOf(Max))
            End If
            ' Where names differ the mapping is explicit: DefaultValue becomes DefaultSpeed, and
            ' DefaultAccel and DefaultDecel become DefaultAcceleration and DefaultDeceleration.
            If e.PropertyName = NameOf(_backingSpeed.DefaultValue) Then
                NotifyPropertyChanged(NameOf(DefaultSpeed))
            End If
            If e.PropertyName = NameOf(_backingSpeed.DefaultAccel) Then
                NotifyPropertyChanged(NameOf(DefaultAcceleration))
            End If
            If e.PropertyName = NameOf(_backingSpeed.DefaultDecel) Then
                NotifyPropertyChanged(NameOf(DefaultDeceleration))
            End If
            If e.PropertyName = NameOf(_backingSpeed.MaxJoggingPercentage) Then
                NotifyPropertyChanged(NameOf(MaxJogPercent))
            End If
            If e.PropertyName = NameOf(_backingSpeed.MinJoggingPercentage) Then
                NotifyPropertyChanged(NameOf(MinJogPercent))
            End If
            If e.PropertyName = NameOf(_backingSpeed.MotorCommand) Then
                NotifyPropertyChanged(NameOf(MotorCommand))
            End If
            If e.PropertyName = NameOf(_backingSpeed.ForwardSLZSpeed) Then
                NotifyPropertyChanged(NameOf(ForwardSLZSpeed))
            End If
            If e.PropertyName = NameOf(_backingSpeed.ForwardSLZPosition) Then
                NotifyPropertyChanged(NameOf(ForwardSLZPosition))
            End If
            If e.PropertyName = NameOf(_backingSpeed.ReverseSLZSpeed) Then
                NotifyPropertyChanged(NameOf(ReverseSLZSpeed))
            End If
            If e.PropertyName = NameOf(_backingSpeed.ReverseSLZPosition) Then
                NotifyPropertyChanged(NameOf(ReverseSLZPosition))
            End If
            ' The Stagehand*SLZ* model names map to the longer StagehandForward and
            ' StagehandReverse names. Any model name not listed in this handler is ignored.
            If e.PropertyName = NameOf(_backingSpeed.StagehandFwdSLZSpeed) Then
                NotifyPropertyChanged(NameOf(StagehandForwardSLZSpeed))
            End If
            If e.PropertyName = NameOf(_backingSpeed.StagehandFwdSLZPosition) Then
                NotifyPropertyChanged(NameOf(StagehandForwardSLZPosition))
            End If
            If e.PropertyName = NameOf(_backingSpeed.StagehandRevSLZSpeed) Then
                NotifyPropertyChanged(NameOf(StagehandReverseSLZSpeed))
            End If
            If e.PropertyName = NameOf(_backingSpeed.StagehandRevSLZPosition) Then
                NotifyPropertyChanged(NameOf(StagehandReverseSLZPosition))
            End If
        End Sub
    End Class
End Namespace
