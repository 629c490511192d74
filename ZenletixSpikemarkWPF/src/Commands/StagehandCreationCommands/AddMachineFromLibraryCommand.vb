' Creates a motor from a machine library item passed as the command parameter and names it after
' the item. It then runs follow-up dialogs chosen by matching the item's name without regard to
' case. Revolver items prompt for a diameter and configure the motor as a revolver, while an item
' named "CM" opens a chain-motor window owned by the main window. The command is enabled only when
' the parameter is a MachineLibraryItem, and execution needs the "Axis Editor" permission.
Imports System.Windows
Imports Zenletix.SpikemarkCore
Imports Zenletix.SpikemarkCore.Auth.Aspects
Imports Zenletix.SpikemarkCore.MachineLibrary

Namespace Commands.StagehandCreationCommands
Public Class AddMachineFromLibraryCommand
    Inherits SecuredCommand
    Private ReadOnly _stagehandSource As StagehandCollection

    Public Sub New(stagehandSource As StagehandCollection)
        MyBase.New()
        _stagehandSource = stagehandSource
    End Sub

    Private _Name As String = "Add Machine From Library"
    Protected Overrides ReadOnly Property Name As String
        Get
            Return _Name
        End Get
    End Property

    Protected Overrides Function SecureCanExecute(parameter As Object) As Boolean
        Return TypeOf parameter Is MachineLibraryItem
    End Function

    <AuthorizationAspect(PermissionName:="Axis Editor")>
    Protected Overrides Sub SecureExecute(parameter As Object)
        Dim machine As MachineLibraryItem = TryCast(parameter, MachineLibraryItem)
        If machine IsNot Nothing Then
            ' The motor is added and named before any dialog runs, so cancelling or entering a bad
            ' diameter still leaves the new motor in the collection.
            Dim newMotor As Motor = _stagehandSource.AddNewMotor(machine.Motor, False)
            newMotor.Name = machine.Name
            ' Both dialog helpers are called every time; each checks the name itself, and no
            ' single name matches both.
            LaunchRevolverDialog(machine, newMotor)
            LaunchCMDialog(machine, newMotor)
        End If
    End Sub
    Private Sub LaunchRevolverDialog(machine As MachineLibraryItem, newMotor As Motor)
        ' Only the names "Revolver" and "Revolver V2", in any letter case, open the diameter
        ' dialog.
        Dim IsRevolverV2 As Boolean = machine.Name.Equals("Revolver V2", StringComparison.OrdinalIgnoreCase)
        If machine.Name.Equals("Revolver", StringComparison.OrdinalIgnoreCase) Or IsRevolverV2 Then
            Dim revolperDiameterDialog As New RevolverDiameterDialog(IsRevolverV2)
            ' GetValueOrDefault(True) treats a Nothing dialog result as accepted; only an explicit
            ' False, such as from a cancel, skips configuration.
            If revolperDiameterDialog.ShowDialog().GetValueOrDefault(True) Then
                Dim rawDialogDiameter As String = revolperDiameterDialog.Diameter
                ' PPR stays 2500 for a plain Revolver. For Revolver V2 it becomes 10000 when
                ' Is10KPPR is set and 5000 when it is not.
                Dim diameter As Integer = 1
                Dim PPR As Double = 2500
                If revolperDiameterDialog.Is10KPPR And IsRevolverV2 Then
                    PPR = 10000
                ElseIf revolperDiameterDialog.Is10KPPR = 0 And IsRevolverV2 Then
                    PPR = 5000
                End If
                ' The pitch diameter is 12 for Revolver V2 and 12.56636 for the plain Revolver.
                Dim pitchDiameter As Double = If(machine.Name.Equals("Revolver V2", StringComparison.OrdinalIgnoreCase), 12, 12.56636)
                Try
                    ' diameter is an Integer, so the parsed Double is rounded (e.g. "24.6" becomes
                    ' 25). Text that fails to parse is reported, as with a cancelled dialog the
                    ' revolver is then not configured.
                    diameter = Double.Parse(rawDialogDiameter)
                Catch ex As Exception
                    MessageBox.Show("The diameter """ & rawDialogDiameter & """ is not a valid number.", _Name, MessageBoxButton.OK, MessageBoxImage.Warning)
                    Exit Sub
                End Try
                newMotor.ConfigureAsRevolver(diameter, PPR, pitchDiameter)
            End If
        End If
    End Sub
    Private Sub LaunchCMDialog(machine As MachineLibraryItem, newMotor As Motor)
        If machine.Name.Equals("CM", StringComparison.OrdinalIgnoreCase) Then
            Dim cmWindow As New AddChainMotorWindow(newMotor)
            ' Setting Owner centres the modal window over the main window. The ShowDialog result
            ' is not checked, so the motor keeps whatever the window did to it.
            cmWindow.Owner = Application.Current.MainWindow
            cmWindow.ShowDialog()
        End If
    End Sub

    Public Overrides Function ToString() As String
        Return "Add Machine From Library Command"
    End Function
End Class
End Namespace
