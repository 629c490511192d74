' Group state held while a motor group has no connection. It reports no status flag and ignores
' group-fault requests and every child-motor event. It leaves only on NetworkConnected, which
' installs a newly built GroupIdle rather than reusing an existing state object.
Imports Zenletix.SpikemarkCore.DataTypes
Imports Zenletix.SpikemarkCore.Enumerations
Imports Zenletix.SpikemarkCore.MotorStates.GroupStates
Imports Zenletix.SpikemarkCore.Movements

Namespace MotorStates.GroupStates

    Public Class GroupDisconnected
        Inherits MotorState
        ''' <summary>
        ''' The same object that is passed to the base constructor, kept typed as MotorGroup so that
        ''' group members such as State and Name can be reached.
        ''' </summary>
        Dim _group As MotorGroup

        Public Sub New(mg As MotorGroup)
            MyBase.New(mg)
            _group = mg
        End Sub

#Region "Incoming State Transitions"

#Region "Instructions from Above"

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

        ''' <summary>
        ''' Unlike GroupGroupFault, a disconnected group does not count as faulted.
        ''' </summary>
        Public Overrides ReadOnly Property IsFaulted() As Boolean
            Get
                Return False
            End Get
        End Property

#End Region

#Region "Low level controller changes"

#End Region

#Region "Infrastructure"

        ''' <summary>
        ''' A group fault raised while disconnected is dropped, with no switchboard action and no
        ''' state change.
        ''' </summary>
        Public Overrides Sub BeginGroupFault()
        End Sub

        ''' <summary>
        ''' Reconnection goes straight to GroupIdle, and nothing is sent to the child motors here.
        ''' </summary>
        Public Overrides Sub NetworkConnected()
            _group.State = New GroupIdle(_group)
        End Sub

#End Region

#End Region

#Region "Child Motor Changes"

        ''' <summary>
        ''' Child-motor events have no effect on a disconnected group, and each handler in this
        ''' region is empty.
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

#Region "UI"

        Public Overrides ReadOnly Property StateName() As String
            Get
                Return "GroupDisconnected"
            End Get
        End Property

        Public Overrides Function ToString() As String
            Return $"{_group.Name} Disconnected"
        End Function

#End Region

    End Class
End Namespace
