Imports Zenletix.SpikemarkCore.Movements
Imports Zenletix.SpikemarkCore.OpenSoundControl
Imports Zenletix.SpikemarkCore.Triggers

Namespace InputTriggers.Actions
    ''' <summary>
    ''' Base class for OSC actions that target one MotorMovement inside a cue. Subclasses set
    ''' _oscAddressPattern and read or write a property of the movement that GetMotorMove finds.
    ''' </summary>
    Public MustInherit Class BaseMotorMovementAction
        Inherits BaseCueAction

        ''' <summary>
        ''' Holds the stagehand tree that GetMotorMove searches by motor name. It is assigned only
        ''' in the constructor.
        ''' </summary>
        Protected _stagehandProvider As IStagehandManager

        Sub New(ByVal cueProvider As ICueManager, stagehandProvider As IStagehandManager)
            MyBase.New(cueProvider)
            _stagehandProvider = stagehandProvider
        End Sub

        ''' <summary>
        ''' Runs the base check, then the whole lookup chain, so it returns True only if a matching
        ''' movement exists when the call is made.
        ''' </summary>
        Public Overrides Function CanExecute(ByVal param As Object) As Boolean
            If Not MyBase.CanExecute(param) Then Return False
            Dim moveData As ActionData = TryCast(param, ActionData)
            If moveData Is Nothing Then Return False
            Return (GetMotorMove(moveData) IsNot Nothing)
        End Function

        ''' <summary>
        ''' Walks from motor to cue, playback trigger, sequence step and movement in that order. It
        ''' returns Nothing as soon as any link is missing.
        ''' </summary>
        Protected Function GetMotorMove(actionData As ActionData) As Movements.MotorMovement
            Dim foundMotor = _stagehandProvider.Stagehands.DeeplyFindMotorByName(actionData.MotorName)
            If foundMotor Is Nothing Then Return Nothing
            Dim foundCue = GetCue(actionData)
            If foundCue Is Nothing Then Return Nothing
            ' CInt rounds, so a playback number of 2.6 selects playback 3.
            Dim pbTrigger = foundCue.GetChildrenOfType(Of PlaybackGoTrigger).FirstOrDefault(Function(p) p.Playback.Number = CInt(actionData.PlaybackNumber))
            If pbTrigger Is Nothing Then Return Nothing
            ' CType throws InvalidCastException if the trigger's Executee is not a Sequence.
            Dim [step] = CType(pbTrigger.Executee, Sequence).GetOrderedListOfGoables(Of SequenceStep)(pbTrigger.Executee).FirstOrDefault(Function(s) s.StepNumber = CInt(actionData.StepNumber))
            If [step] Is Nothing Then Return Nothing
            ' The movement is matched by reference to the motor found by name, not by comparing
            ' names.
            Return [step].GetChildrenOfType(Of MotorMovement).FirstOrDefault(Function(m) m.Motor Is foundMotor)
        End Function

        Protected Overrides Function PackOSCActionData(msg As Message) As ActionData
            'AUDIO/../CUE/n/PB/t/STEP/m/MOTOR/s/MOVE/.. 
            Dim data As Double = Double.NaN
            ' Data stays NaN if the first argument is not numeric. If TryParse runs and fails, it
            ' sets data to 0.
            If msg.IsNumericArgument(0) Then
                Double.TryParse(msg.Arguments(0).Data.ToString, data)
            End If
            ' Address containers 2, 8, 4 and 6 fill the first four ActionData arguments in that
            ' order.
            Return New ActionData(msg.GetContainer(2), msg.GetContainer(8), msg.GetContainer(4), msg.GetContainer(6), data, "")
        End Function
    End Class
End Namespace
