' Offers the selected motor stagehand for adding to the machine library. SecureCanExecute enables
' the command only when there is a single selected stagehand and it is backed by a Motor.
' SecureExecute requires the "Axis Editor" permission through its aspect. It wraps that motor in a
' new library item, adds it to the shared library instance, and then saves the library as the
' default one.
Imports Zenletix.SpikemarkCore
Imports Zenletix.SpikemarkCore.Auth.Aspects
Imports Zenletix.SpikemarkCore.MachineLibrary
Imports Zenletix.SpikemarkWPF.ViewModels
Imports ZENLETIX.Logging

Namespace Commands.StagehandCommands
Public Class AddLibraryMachineCommand
    Inherits SecuredCommand

    Public Sub New(ByVal selectionManager As IStagehandSelectionManager)
        MyBase.New()
        _selectionManager = selectionManager
    End Sub

    Private _selectionManager As IStagehandSelectionManager

    Private _Name As String = "Add Stagehand To Library"

    Protected Overrides ReadOnly Property Name As String
        Get
            Return _Name
        End Get
    End Property

    Protected Overrides Function SecureCanExecute(ByVal parameter As Object) As Boolean
        If _selectionManager.SelectedStagehand Is Nothing Then
            Return False
        Else
            ' TypeOf...Is also accepts subclasses of Motor, while any other kind of stagehand
            ' disables the command.
            Return TypeOf (_selectionManager.SelectedStagehand.BackingStagehand) Is Motor
        End If
    End Function

    <AuthorizationAspect(PermissionName:="Axis Editor")>
    Protected Overrides Sub SecureExecute(ByVal parameter As Object)
        ActivityLog.LogInfo(Me, "Executed")

        Dim backingMotor As Motor = TryCast(_selectionManager.SelectedStagehand.BackingStagehand, Motor)

        MachineLibrary.Instance.Add(New MachineLibraryItem(backingMotor))
        ' Saving right after the add writes the new entry out as part of the same action.
        MachineLibrary.Instance.SaveAsDefaultLibary()
    End Sub

    Public Overrides Function ToString() As String
        Return "Add Library Machine Command"
    End Function

End Class

End Namespace
