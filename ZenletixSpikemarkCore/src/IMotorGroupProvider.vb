''' <summary>
''' Returns the MotorGroup associated with a given child Motor.
''' </summary>
Public Interface IMotorGroupProvider
    Function GetGroupMotorFromChildMotor(motor As Motor) As MotorGroup
End Interface
