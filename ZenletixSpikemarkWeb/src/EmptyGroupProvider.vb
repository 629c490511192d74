Option Infer Off
Imports Zenletix.SpikemarkCore

Public Class EmptyGroupProvider
    Implements IMotorGroupProvider

    ''' <summary>
    ''' Always returns Nothing, so no motor is ever reported as a child of a group.
    ''' </summary>
    Public Function GetGroupMotorFromChildMotor(ByVal motor As Motor) As MotorGroup Implements IMotorGroupProvider.GetGroupMotorFromChildMotor
        Return Nothing

    End Function
End Class
