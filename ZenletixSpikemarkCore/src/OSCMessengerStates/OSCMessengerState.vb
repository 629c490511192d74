Imports Zenletix.SpikemarkCore.Movements
Imports Zenletix.SpikemarkCore.OpenSoundControl

Namespace OSCMessengerStates
    ''' <summary>
    ''' Each state is a single shared instance owned by the stagehand. A transition swaps the
    ''' stagehand's current state. Operations a state does not override are ignored.
    ''' </summary>
    Public MustInherit Class OSCMessengerState
        Public Enum StateEnum As Integer
            Idle
            MovementLoaded
            Running
            Complete
            Inactive
        End Enum
        Protected _oscStagehand As OSCStagehand
        Public Sub New(hand As OSCStagehand)
            _oscStagehand = hand
        End Sub

        ''' <summary>
        ''' Any state can be deactivated unless it overrides this.
        ''' </summary>
        Public Overridable Sub SetInactive()
            SetMessengerState(OSCMessengerState.StateEnum.Inactive)
        End Sub
        Public Overridable Sub LoadMovement(movement As OSCMessengerMovement)
            'Dummy call to initialize OSCMessengerMovement if no override in subs
        End Sub

        Public Overridable Sub UnloadMovement(movement As OSCMessengerMovement)
            'Dummy call to initialize OSCMessengerMovement if no override in subs
        End Sub

        Public Overridable Sub RunMovement(movement As OSCMessengerMovement)
            'Dummy call to initialize OSCMessengerMovement if no override in subs
        End Sub

        Public Overridable Sub SoftStop()
            'Dummy call to initialize soft stop if no override in subs
        End Sub

        Public Overridable Sub SetActive()
            'Dummy call to initialize set active if no override in subs        
        End Sub

        Public MustOverride ReadOnly Property StateName As String

        Public Overrides Function ToString() As String
            Return "Base State"
        End Function

        Protected Sub SetMessengerState(newState As StateEnum)
            ' Requires InitStates to have filled every StateEnum value. A missing key throws
            ' KeyNotFoundException.
            _oscStagehand.OSCMessengerState = _oscStagehand.States.Item(newState)
        End Sub
    End Class
End Namespace
