' Creates a cue with the next valid ID from the cue collection, inserts it in order, and then
' starts editing on its view model. The view model is found by a reference match on BackingCue in
' the shared observable list. Editing therefore starts only when that list already holds a wrapper
' for the new instance at that point.
Imports System.Windows.Input
Imports Zenletix.SpikemarkCore
Imports Zenletix.SpikemarkCore.Auth.Aspects
Imports ZENLETIX.DataStructures
Imports ZENLETIX.Logging
Imports Zenletix.SpikemarkWPF.ViewModels

Namespace Commands.CueCommands
Public Class AddCueCommand
    Inherits SecuredCommand

    Private ReadOnly _cueSource As CueCollection
    Private ReadOnly _cueVMSource As UniqueObservableList(Of CueVM)

    Public Sub New(cueSource As CueCollection, cueVMSource As UniqueObservableList(Of CueVM))
        _cueSource = cueSource
        _cueVMSource = cueVMSource
    End Sub

    Dim _Name As String = "Add Cue"
    Protected Overrides ReadOnly Property Name() As String
        Get
            Return _Name
        End Get
    End Property

    Protected Overrides Function SecureCanExecute(parameter As Object) As Boolean
        Return True
    End Function

    <AuthorizationAspect(PermissionName:="Goable Editor")>
    Protected Overrides Sub SecureExecute(parameter As Object)
        Dim newCue As New Cue(_cueSource.GetNextNewValidID)

        ActivityLog.LogInfo(Me, "Executed")

        _cueSource.InsertOrdered(newCue)
        ' This is a reference comparison, so only a view model wrapping this exact Cue object
        ' matches. If none exists yet, IsNewing and the edit command are both skipped.
        Dim cueVM As CueVM = _cueVMSource.FirstOrDefault(Function(c) c.BackingCue Is newCue)
        If cueVM IsNot Nothing Then
            cueVM.IsNewing = True
            Dim cmd As ICommand = New EditMovementOrTriggerCommand(False)
            If cmd.CanExecute(cueVM) Then
                cmd.Execute(cueVM)
            End If
        End If
    End Sub

    'Super Temp LAME EXPEDIENCY
    Public Function CreateCue() As Cue
        Return New Cue(_cueSource.GetNextNewValidID)
    End Function

    ''' <summary>
    ''' Unlike SecureExecute, this inserts without the view model lookup or the edit step.
    ''' </summary>
    Public Sub AddCueToList(cue As Cue)
        ActivityLog.LogInfo(Me, "Executed")
        _cueSource.InsertOrdered(cue)
    End Sub

    Public Overrides Function ToString() As String
        Return "Add Cue Command"
    End Function
End Class
End Namespace
