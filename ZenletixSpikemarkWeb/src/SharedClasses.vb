' Flattens live motor and motor-group objects from the core library into plain property bags of
' Booleans, numbers and display strings. Each class can be filled in two ways: the constructor
' reads a live object, and the shared Create factory copies raw values into the same properties
' through the parameterless constructor. Switch faults become True only when their switch state is
' Activated, and unit enums become short display symbols. The motor class keeps a numeric rounded
' position; the group class stores a preformatted "value ± deviation" string instead.
Imports System.Collections.ObjectModel
Imports Zenletix.SpikemarkCore
Imports Zenletix.SpikemarkCore.Spikes
Imports Newtonsoft.Json
Public Class SimpleMotor
    Public Property ID As Guid
    Public Property Name As String
    ''' <summary>
    ''' Assigned from the source motor's own collection, so this holds the same instance rather than
    ''' a copy, and changes to either are seen by both.
    ''' </summary>
    Public Property Spikes As ObservableCollection(Of Spike)
    Public Property Position As Double
    Public Property PosUnits As String
    Public Property Connected As Boolean
    Public Property DriveFault As Boolean
    Public Property BrakeFault As Boolean
    Public Property UltimateLimit As Boolean
    Public Property FwdLimit As Boolean
    Public Property RevLimit As Boolean
    Public Property EStop As Boolean
    Public Property MaxFwd As Double
    Public Property MinRev As Double
    Public Property Active As Boolean
    Public Property DefaultSpeed As Double
    Public Property DefaultAcel As Double
    Public Property MinJog As Double
    Public Property MaxJog As Double
    Public Property PositionFault As Boolean
    Public Property GroupFault As Boolean
    Public Property FwdInterlock As Boolean
    Public Property RevInterlock As Boolean
    Public Property AllStopInterlock As Boolean
    Public Property ExternalFault As Boolean
    Public Property XGroove As Boolean
    Public Property Overweight As Boolean
    Public Property Underweight As Boolean
    Public Property Stopping As Boolean

    ''' <summary>
    ''' Needed by Create, whose object initializer builds an empty instance and then sets each
    ''' property.
    ''' </summary>
    Public Sub New()
    End Sub

    Public Sub New(m As Motor)
        ID = m.ID
        Name = m.Name
        Spikes = m.Spikes
        ' Math.Round with two digits uses the default midpoint rule, round half to even; for
        ' example, 3.14159 becomes 3.14.
        Position = Math.Round(m.Position.Value, 2)
        PosUnits = PosUnitsToSymbols(m.Position.Units)
        ' True only for the Connected state; every other connection status gives False.
        Connected = m.Connection.Status.Equals(ConnectionState.Connected)
        ' Each switch-based flag is True only for SwitchState.Activated, so any other state reads
        ' as not faulted.
        DriveFault = m.Faults.DriveFault.Equals(Stagehand.SwitchState.Activated)
        BrakeFault = m.Faults.BrakeFault.Equals(Stagehand.SwitchState.Activated)
        UltimateLimit = m.Faults.UltimateLimitSwitch.Equals(Stagehand.SwitchState.Activated)
        FwdLimit = m.Faults.FwdLimitSwitch.Equals(Stagehand.SwitchState.Activated)
        RevLimit = m.Faults.RevLimitSwitch.Equals(Stagehand.SwitchState.Activated)
        ' Unlike the switch faults, EStop is already a Boolean and is copied as it is.
        EStop = m.Faults.EStop
        MaxFwd = m.Position.MaxForward
        MinRev = m.Position.MinReverse
        Active = m.Active
        DefaultSpeed = m.Speed.DefaultValue
        DefaultAcel = m.Speed.DefaultAccel
        MinJog = m.Speed.MinJoggingPercentage
        MaxJog = m.Speed.MaxJoggingPercentage
        ' "Is" compares references, so a flag is set only when the motor's current state is the
        ' exact object stored under that key in States. Two such flags can be True together only
        ' if States maps both keys to one object.
        PositionFault = m.States(MotorStates.MotorState.MotorStateEnum.PositionError) Is m.State
        GroupFault = m.States(MotorStates.MotorState.MotorStateEnum.GroupError) Is m.State
        Stopping = m.States(MotorStates.MotorState.MotorStateEnum.SoftStopping) Is m.State
        FwdInterlock = m.Faults.FwdInterlock.Equals(Stagehand.SwitchState.Activated)
        RevInterlock = m.Faults.RevInterlock.Equals(Stagehand.SwitchState.Activated)
        AllStopInterlock = m.Faults.AllStopInterlock.Equals(Stagehand.SwitchState.Activated)
        ExternalFault = m.Faults.ExternalFault.Equals(Stagehand.SwitchState.Activated)
        XGroove = m.Faults.XGrooveSwitch.Equals(Stagehand.SwitchState.Activated)
        Overweight = m.States(MotorStates.MotorState.MotorStateEnum.Overweight) Is m.State
        Underweight = m.States(MotorStates.MotorState.MotorStateEnum.Underweight) Is m.State
    End Sub

    ''' <summary>
    ''' Parameters map to properties by position, not by name: speed fills DefaultSpeed, acel fills
    ''' DefaultAcel, posErr fills PositionFault and grpErr fills GroupFault. No return type is
    ''' declared, so callers receive Object.
    ''' </summary>
    Public Shared Function Create(id As Guid, name As String, spikes As ObservableCollection(Of Spike),
                                  position As Double, posUnits As String, connected As Boolean,
                                  driveFault As Boolean, brakeFault As Boolean, ultimateLimit As Boolean,
                                  fwdLimit As Boolean, revLimit As Boolean, eStop As Boolean,
                                  maxFwd As Double, minRev As Double, active As Boolean,
                                  speed As Double, acel As Double, minJog As Double, maxJog As Double,
                                  posErr As Boolean, grpErr As Boolean,
                                  fwdILock As Boolean, revILock As Boolean, allStp As Boolean,
                                  extFlt As Boolean, xGrv As Boolean, overweight As Boolean, underweight As Boolean, stopping As Boolean)
        Return New SimpleMotor With {.ID = id, .Name = name, .Spikes = spikes, .Position = position, .PosUnits = posUnits, .Connected = connected, .DriveFault = driveFault, .BrakeFault = brakeFault, .UltimateLimit = ultimateLimit,
                                        .FwdLimit = fwdLimit, .RevLimit = revLimit, .EStop = eStop, .MaxFwd = maxFwd, .MinRev = minRev, .Active = active, .DefaultSpeed = speed, .DefaultAcel = acel, .MinJog = minJog, .MaxJog = maxJog,
                                        .PositionFault = posErr, .GroupFault = grpErr, .FwdInterlock = fwdILock, .RevInterlock = revILock, .AllStopInterlock = allStp, .ExternalFault = extFlt, .XGroove = xGrv,
                                        .Overweight = overweight, .Underweight = underweight, .Stopping = stopping}
    End Function

    ''' <summary>
    ''' No return type is declared, so the result is Object and is converted to the String PosUnits
    ''' on assignment. Inches and feet use the double-quote and apostrophe characters; a unit not
    ''' listed yields an empty string.
    ''' </summary>
    Public Shared Function PosUnitsToSymbols(units As PositionUnits)
        Select Case units
            Case PositionUnits.Degrees : Return Chr(176)
            Case PositionUnits.Inches : Return Chr(34)
            Case PositionUnits.millimeters : Return "mm"
            Case PositionUnits.Counts : Return "cts"
            Case PositionUnits.Feet : Return Chr(39)
            Case PositionUnits.Meters : Return "m"
            Case Else : Return ""
        End Select
    End Function

    ''' <summary>
    ''' Booleans format as True or False, so a motor at 3.14 mm gives "Name at 3.14mm is True", with
    ''' no space before the unit.
    ''' </summary>
    Public Overrides Function ToString() As String
        Return $"{Name} at {Position}{PosUnits} is {Connected}"
    End Function
End Class
Public Class SimpleMotorGroup
    Public Property ID As Guid
    Public Property Name As String
    ''' <summary>
    ''' Stored as display text, not a number, so a caller cannot do arithmetic on the group
    ''' position.
    ''' </summary>
    Public Property Position As String
    Public Property PosUnits As String
    Public Property Connected As Boolean
    Public Property DriveFault As Boolean
    Public Property BrakeFault As Boolean
    Public Property UltimateLimit As Boolean
    Public Property FwdLimit As Boolean
    Public Property RevLimit As Boolean
    Public Property EStop As Boolean
    Public Property DefaultSpeed As Double
    Public Property DefaultAcel As Double
    Public Property MinJog As Double
    Public Property MaxJog As Double
    Public Property Active As Boolean
    ''' <summary>
    ''' The live-group constructor never sets this, so it stays False there; only Create assigns it.
    ''' </summary>
    Public Property PositionFault As Boolean
    Public Property GroupFault As Boolean
    Public Sub New()

    End Sub

    Public Sub New(m As MotorGroup)
        ID = m.ID
        Name = m.Name
        ' N2 and N1 use the current culture's separators; a value of 1234.567 with STD 0.44 gives
        ' "1,234.57 ± 0.4" under a US-style culture. Chr(177) is resolved through the system ANSI
        ' code page.
        Position = $"{m.Position.Value:N2} {Chr(177)} {m.Position.STD:N1}"
        PosUnits = PosUnitsToSymbols(m.Position.Units)
        Connected = m.Connection.Status.Equals(ConnectionState.Connected)
        ' Plain enum equality here gives the same result as the Equals calls used in SimpleMotor.
        DriveFault = (m.Faults.DriveFault = Stagehand.SwitchState.Activated)
        BrakeFault = (m.Faults.BrakeFault = Stagehand.SwitchState.Activated)
        UltimateLimit = (m.Faults.UltimateLimitSwitch = Stagehand.SwitchState.Activated)
        FwdLimit = (m.Faults.FwdLimitSwitch = Stagehand.SwitchState.Activated)
        RevLimit = (m.Faults.RevLimitSwitch = Stagehand.SwitchState.Activated)
        EStop = m.Faults.EStop
        DefaultSpeed = m.Speed.DefaultValue
        DefaultAcel = m.Speed.DefaultAccel
        MinJog = m.Speed.MinJoggingPercentage
        MaxJog = m.Speed.MaxJoggingPercentage
        Active = m.Active
        ' The group fault comes from the state's own IsFaulted flag rather than from a reference
        ' check against a state table.
        GroupFault = m.State.IsFaulted
    End Sub

    ''' <summary>
    ''' Unlike the constructor, this factory takes the position and deviation as numbers and formats
    ''' them itself with the same N2 and N1 pattern.
    ''' </summary>
    Public Shared Function Create(id As Guid, name As String, pos As Double, std As Double, posUnits As String, connected As Boolean, driveFault As Boolean, brakeFault As Boolean, ultLim As Boolean, fwd As Boolean, rev As Boolean, eStop As Boolean, speed As Double, acel As Double, minJog As Double, maxJog As Double, active As Boolean, posErr As Boolean, grpErr As Boolean) As SimpleMotorGroup
        Return New SimpleMotorGroup With {.ID = id, .Name = name, .Position = $"{pos:N2} {Chr(177)} {std:N1}", .PosUnits = posUnits, .Connected = connected, .DriveFault = driveFault, .BrakeFault = brakeFault, .UltimateLimit = ultLim, .FwdLimit = fwd, .RevLimit = rev, .EStop = eStop,
            .DefaultSpeed = speed, .DefaultAcel = acel, .MinJog = minJog, .MaxJog = maxJog, .Active = active, .PositionFault = posErr, .GroupFault = grpErr}
    End Function

    ''' <summary>
    ''' Duplicates SimpleMotor's mapping, so a new unit must be added in both places to display the
    ''' same symbol.
    ''' </summary>
    Public Shared Function PosUnitsToSymbols(units As PositionUnits)
        Select Case units
            Case PositionUnits.Degrees : Return Chr(176)
            Case PositionUnits.Inches : Return Chr(34)
            Case PositionUnits.millimeters : Return "mm"
            Case PositionUnits.Counts : Return "cts"
            Case PositionUnits.Feet : Return Chr(39)
            Case PositionUnits.Meters : Return "m"
            Case Else : Return ""
        End Select
    End Function

    ''' <summary>
    ''' Returns only the name, so lists of groups show no position or status.
    ''' </summary>
    Public Overrides Function ToString() As String
        Return $"{Name}"
    End Function
End Class
