' Handles the Fx once a movement is loaded and ready to run. Output, load and unload calls switch
' the Fx to its Idle state object, and all but unload pass the same call on so Idle handles it.
' RunMovement turns the loaded cue's four outputs into enable or disable requests on the
' connection, then moves through Running. SoftStop hands control to the SoftStopping state.
Option Explicit On
Option Infer Off
Imports Zenletix.SpikemarkCore.Spikes
Imports Zenletix.SpikemarkCore.Movements

Namespace FxStates

    Public Class MovementLoaded
        Inherits FxState
        Public Sub New(fx As Fx)
            MyBase.New(fx)
        End Sub

        Public Overrides Sub BeginDisableOutput(outputNumber As Integer)
            ' Setting the state first means the forwarded call below runs in Idle, not here.
            _fx.FxState = _fx.states(FxState.FxStateEnum.Idle)
            _fx.FxState.BeginDisableOutput(outputNumber)
        End Sub
        Public Overrides Sub BeginEnableOutput(outputNumber As Integer)
            _fx.FxState = _fx.states(FxState.FxStateEnum.Idle)
            _fx.FxState.BeginEnableOutput(outputNumber)
        End Sub

        ''' <summary>
        ''' Only the state changes here, and no request is sent on the connection.
        ''' </summary>
        Public Overrides Sub UnLoadMovement(move As Movement)
            _fx.FxState = _fx.states(FxState.FxStateEnum.Idle)
        End Sub

        Public Overrides Sub LoadMovement(move As Movement)
            ' Loading another movement is handled as if from Idle, replacing the loaded one there.
            _fx.FxState = _fx.states(FxState.FxStateEnum.Idle)
            _fx.FxState.LoadMovement(move)
        End Sub

        Public Overrides Sub RunMovement()
            ' Both casts throw if the current movement is not an FxMovement or its position is not
            ' an FxSpike.
            Dim theCue As FxSpike = CType(CType(_fx.CurrentMovement, FxMovement).Position, FxSpike)

            ' The outputs are copied into a new spike, so the masking below leaves the cue's own
            ' values unchanged.
            Dim NewSpikeSwitchState As FxSpike = New FxSpike
            NewSpikeSwitchState.Output1 = theCue.Output1
            NewSpikeSwitchState.Output2 = theCue.Output2
            NewSpikeSwitchState.Output3 = theCue.Output3
            NewSpikeSwitchState.Output4 = theCue.Output4

            ' An inactive output becomes Unknown so that no request is sent for it. For example,
            ' if the cue has Output1 Activated but Output1Active is False, nothing is sent for
            ' output 1.
            If _fx.Output1Active = False Then
                NewSpikeSwitchState.Output1 = Stagehand.SwitchState.Unknown
            End If

            If _fx.Output2Active = False Then
                NewSpikeSwitchState.Output2 = Stagehand.SwitchState.Unknown
            End If

            If _fx.Output3Active = False Then
                NewSpikeSwitchState.Output3 = Stagehand.SwitchState.Unknown
            End If

            If _fx.Output4Active = False Then
                NewSpikeSwitchState.Output4 = Stagehand.SwitchState.Unknown
            End If


            ' Only Activated or Clear send a request, and outputs are sent in order 1 to 4.
            If NewSpikeSwitchState.Output1 <> Stagehand.SwitchState.Unknown Then
                ' Only Activated and Clear send anything, so any other value also sends nothing
                ' for this output.
                If NewSpikeSwitchState.Output1 = Stagehand.SwitchState.Activated Then
                    ' The request text is the opcode followed by a comma and the output number.
                    _fx.Connection.IssueRequestNow(FxOpcodes.ENABLE_OUTPUT & ",1")
                ElseIf NewSpikeSwitchState.Output1 = Stagehand.SwitchState.Clear Then
                    _fx.Connection.IssueRequestNow(FxOpcodes.DISABLE_OUTPUT & ",1")
                End If
            End If

            If NewSpikeSwitchState.Output2 <> Stagehand.SwitchState.Unknown Then
                If NewSpikeSwitchState.Output2 = Stagehand.SwitchState.Activated Then
                    _fx.Connection.IssueRequestNow(FxOpcodes.ENABLE_OUTPUT & ",2")
                ElseIf NewSpikeSwitchState.Output2 = Stagehand.SwitchState.Clear Then
                    _fx.Connection.IssueRequestNow(FxOpcodes.DISABLE_OUTPUT & ",2")
                End If
            End If

            If NewSpikeSwitchState.Output3 <> Stagehand.SwitchState.Unknown Then
                If NewSpikeSwitchState.Output3 = Stagehand.SwitchState.Activated Then
                    _fx.Connection.IssueRequestNow(FxOpcodes.ENABLE_OUTPUT & ",3")
                ElseIf NewSpikeSwitchState.Output3 = Stagehand.SwitchState.Clear Then
                    _fx.Connection.IssueRequestNow(FxOpcodes.DISABLE_OUTPUT & ",3")
                End If
            End If

            If NewSpikeSwitchState.Output4 <> Stagehand.SwitchState.Unknown Then
                If NewSpikeSwitchState.Output4 = Stagehand.SwitchState.Activated Then
                    _fx.Connection.IssueRequestNow(FxOpcodes.ENABLE_OUTPUT & ",4")
                ElseIf NewSpikeSwitchState.Output4 = Stagehand.SwitchState.Clear Then
                    _fx.Connection.IssueRequestNow(FxOpcodes.DISABLE_OUTPUT & ",4")
                End If
            End If
            'OK fxOpcodes are set up here.

            _fx.FxState = _fx.states(FxState.FxStateEnum.Running)
            ' Running's OutputsChanged sets the state to Complete, so the Fx ends this method in
            ' Complete rather than Running.
            _fx.FxState.OutputsChanged()
        End Sub

        Public Overrides Sub SoftStop()
            ' SoftStopping's SoftStop sends a disable for all four outputs, and its
            ' EndDisableOutput returns the Fx to Idle.
            _fx.FxState = _fx.states(FxState.FxStateEnum.SoftStopping)
            _fx.FxState.SoftStop()
        End Sub

        ''' <summary>
        ''' StateName gives the state's name, while ToString gives a display label.
        ''' </summary>
        Public Overrides ReadOnly Property StateName As String
            Get
                Return "MovementLoaded"
            End Get
        End Property
        Public Overrides Function ToString() As String
            Return "Loaded cue"
        End Function
    End Class

End Namespace
