' Group state entered when a group fault occurs. It reports IsFaulted, ignores repeated fault
' requests and child-motor events, and is left only when a movement load or a jog start is
' requested. Those two requests install a new GroupIdle and pass the call on to it, so GroupIdle's
' own checks, such as AllowedToBeGrouped, still decide whether anything happens. EndGroupFault
' terminates the group's switchboard without leaving this state.
Imports Zenletix.SpikemarkCore.Movements

Namespace MotorStates.GroupStates
    Public Class GroupGroupFault : Inherits MotorState

        Dim _group As MotorGroup

        Public Sub New(mg As MotorGroup)
            MyBase.New(mg)
            _group = mg
        End Sub

#Region "Incoming State Transitions"

#Region "Instructions from above"

        Public Overrides ReadOnly Property IsIdle() As Boolean
            Get
                Return False
            End Get
        End Property

        Public Overrides ReadOnly Property IsLoaded() As Boolean
            Get
                Return False
            End Get
        End Property

        Public Overrides ReadOnly Property IsRunning() As Boolean
            Get
                Return False
            End Get
        End Property

        Public Overrides ReadOnly Property IsComplete() As Boolean
            Get
                Return False
            End Get
        End Property

        Public Overrides ReadOnly Property IsFaulted() As Boolean
            Get
                Return True
            End Get
        End Property

#End Region

#Region "Infrastructure"

        Public Overrides Sub BeginGroupFault()
            'Do Nothing here since we are already in a group fault

        End Sub

        ''' <summary>
        ''' GroupGroupJoggingBase calls this right after switching here, so the switchboard is torn
        ''' down as part of entering the fault.
        ''' </summary>
        Public Overrides Sub EndGroupFault()
            _group.HandleSwitchboard(MotorGroup.SwitchboardActionEnum.TerminateSwitchboard)
        End Sub

        ''' <summary>
        ''' The fault is left before the load is attempted. If GroupIdle then declines the load, the
        ''' group stays idle rather than faulted.
        ''' </summary>
        Public Overrides Sub BeginLoadMovement(move As Movement)
            _group.State = New GroupIdle(_group)
            _group.State.BeginLoadMovement(move)
        End Sub

        ''' <summary>
        ''' Same pattern as a load: leave the fault first, then let GroupIdle decide whether to
        ''' start the jog.
        ''' </summary>
        Public Overrides Sub BeginStartJog(direction As Integer)
            _group.State = New GroupIdle(_group)
            _group.State.BeginStartJog(direction)
        End Sub

#End Region

#End Region

#Region "Child Motors"

#Region "Infrastructure"

#End Region

#End Region

#Region "UI"
        Public Overrides ReadOnly Property StateName() As String
            Get
                Return "GroupGroupFault"
            End Get
        End Property

        Public Overrides Function ToString() As String
            Return $"{_group.Name} Fault"
        End Function
#End Region

#Region "Child Motor Changes"

        ''' <summary>
        ''' Each child-motor handler below is empty, so child events never change this state.
        ''' </summary>
        Public Overrides Sub LimitSwitchesChanged()
        End Sub

        Public Overrides Sub UltimateLimitSwitchChanged()
        End Sub

        Public Overrides Sub XGrooveSwitchChanged()
        End Sub

        Public Overrides Sub DriveFaultChanged()
        End Sub

        Public Overrides Sub BrakeFaultChanged()
        End Sub

        Public Overrides Sub ExternalFaultChanged()
        End Sub

        Public Overrides Sub FwdInterlockChanged()
        End Sub

        Public Overrides Sub RevInterlockChanged()
        End Sub

        Public Overrides Sub AllStopInterlockChanged()
        End Sub

        Public Overrides Sub EStopChanged(stopped As Boolean)
        End Sub

        Public Overrides Sub PositionChanged()
        End Sub

        Public Overrides Sub PositionReset()
        End Sub

        Public Overrides Sub PositionScaleChanged()
        End Sub

        Public Overrides Sub LoadCellStateChanged()
        End Sub

        Public Overrides Sub LoadCellMismatch()
        End Sub

#End Region

    End Class

End Namespace
