Option Strict ON
Option Explicit On
Option Infer OFF

Imports Zenletix.SpikemarkCore
Imports Zenletix.SpikemarkCore.Auth.Aspects
Imports Zenletix.SpikemarkWPF.ViewModels.Stagehands

Namespace ViewModels
Partial Public Class SelectedStagehandsViewModel
    Inherits BaseViewModel

#Region " Properties "

    Public Property MaxSpeed As String
        Get
            ' With nothing selected the field shows blank rather than "(varies)".
            If SelectedStagehands.Count = 0 Then Return Nothing
            Dim lst As New List(Of Speed)
            lst.AddRange(From motor As MotorVM In SelectedStagehands.OfType(Of MotorVM)
                Select motor.BackingMotor.Speed)
            ' A group counts through its member motors, so a group and a loose motor with equal
            ' speeds read as one value.
            lst.AddRange(From grp As MotorGroupVM In SelectedStagehands.OfType(Of MotorGroupVM)
                From child As Motor In grp.BackingMotorGroup.Motors
                Select child.Speed)
            Dim val As Double? = Me.GetDoubleValue("Max", GetType(Speed), lst, lst.Count, 0, 1E-03)
            ' Up to two decimals with no trailing zeros, e.g. 1.5 shows "1.5" and 3 shows "3".
            Return If(val Is Nothing, VARIES_TEXT, String.Format("{0:##0.##}", val))
        End Get
        <AuthorizationAspect(PermissionName:="Max Speed")>
        Set(value As String)
            Dim newMax As Double
            ' Text that does not parse under the current culture is ignored, with no change and no
            ' notification.
            If Double.TryParse(value, newMax) Then
                Dim lst As List(Of Speed) = (From motor As MotorVM In SelectedStagehands.OfType(Of MotorVM)
                    Select motor.BackingMotor.Speed).ToList
                Dim grps As List(Of MotorGroupVM) = (From grp As MotorGroupVM In SelectedStagehands.OfType(Of MotorGroupVM)
                    Select grp).ToList
                ' Receives the raw string, not the parsed number.
                Me.SetDoubleValue("Max", GetType(Speed), lst, lst.Count, value)
                For Each grp As MotorGroupVM In grps
                    ' Writes the group's own Speed rather than its members', which the getter
                    ' reads. The cast throws if the backing group is not a Motor.
                    DirectCast(grp.BackingMotorGroup, Motor).Speed.Max = newMax
                Next
                NotifyPropertyChanged("MaxSpeed")
                ' A lower maximum can change which selected motor is slowest.
                NotifyPropertyChanged("SelectedSlowestMaxSpeed")
            End If
        End Set
    End Property

    Public Property DefaultSpeed As String
        Get
            If SelectedStagehands.Count = 0 Then Return Nothing
            Dim lst As New List(Of Speed)
            lst.AddRange(From motor As MotorVM In SelectedStagehands.OfType(Of MotorVM)
                Select motor.BackingMotor.Speed)
            lst.AddRange(From grp As MotorGroupVM In SelectedStagehands.OfType(Of MotorGroupVM)
                From child As Motor In grp.BackingMotorGroup.Motors
                Select child.Speed)
            Dim val As Double? = Me.GetDoubleValue("DefaultValue", GetType(Speed), lst, lst.Count, 0, 1E-03)
            Return If(val Is Nothing, VARIES_TEXT, String.Format("{0:##0.##}", val))
        End Get
        <AuthorizationAspect(PermissionName:="Default Speed")>
        Set(value As String)
            Dim newSpeed As Double
            If Double.TryParse(value, newSpeed) Then
                Dim lst As List(Of Speed) = (From motor As MotorVM In SelectedStagehands.OfType(Of MotorVM)
                    Select motor.BackingMotor.Speed).ToList
                Dim grps As List(Of MotorGroupVM) = (From grp As MotorGroupVM In SelectedStagehands.OfType(Of MotorGroupVM)
                    Select grp).ToList
                Me.SetDoubleValue("DefaultValue", GetType(Speed), lst, lst.Count, value)
                For Each grp As MotorGroupVM In grps
                    ' As with MaxSpeed, this sets the group's own Speed.
                    DirectCast(grp.BackingMotorGroup, Motor).Speed.DefaultValue = newSpeed
                Next
                NotifyPropertyChanged("DefaultSpeed")
            End If
        End Set
    End Property

    Public Property DefaultAccel As String
        Get
            If SelectedStagehands.Count = 0 Then Return Nothing
            Dim lst As New List(Of Speed)
            lst.AddRange(From motor As MotorVM In SelectedStagehands.OfType(Of MotorVM)
                Select motor.BackingMotor.Speed)
            lst.AddRange(From grp As MotorGroupVM In SelectedStagehands.OfType(Of MotorGroupVM)
                From child As Motor In grp.BackingMotorGroup.Motors
                Select child.Speed)
            Dim val As Double? = Me.GetDoubleValue("DefaultAccel", GetType(Speed), lst, lst.Count, 0, 1E-03)
            Return If(val Is Nothing, VARIES_TEXT, String.Format("{0:##0.##}", val))
        End Get
        <AuthorizationAspect(PermissionName:="Default Accel")>
        Set(value As String)
            Dim newAccel As Double
            If Double.TryParse(value, newAccel) Then
                Dim lst As List(Of Speed) = (From motor As MotorVM In SelectedStagehands.OfType(Of MotorVM)
                    Select motor.BackingMotor.Speed).ToList
                Dim grps As List(Of MotorGroupVM) = (From grp As MotorGroupVM In SelectedStagehands.OfType(Of MotorGroupVM)
                    Select grp).ToList
                Me.SetDoubleValue("DefaultAccel", GetType(Speed), lst, lst.Count, value)
                For Each grp As MotorGroupVM In grps
                    ' As with MaxSpeed, this sets the group's own Speed.
                    DirectCast(grp.BackingMotorGroup, Motor).Speed.DefaultAccel = newAccel
                Next
                NotifyPropertyChanged("DefaultAccel")
            End If
        End Set
    End Property
#End Region

End Class
End Namespace
