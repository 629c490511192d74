' Copies a cue, gives the copy the next valid cue number and inserts it into the cue collection
' with InsertOrdered, then opens the copy in the movement editor. The command accepts either a Cue
' or a CueVM that wraps one. Afterwards the view-model list is searched for the entry whose
' BackingCue is the copy. The editor only opens if that list already holds a wrapper for the new
' cue.
Imports Zenletix.SpikemarkCore
Imports Zenletix.SpikemarkCore.Auth.Aspects
Imports ZENLETIX.DataStructures
Imports System.Windows.Input

Namespace Commands.CueCommands

    Public Class DuplicateCueCommand
        Inherits SecuredCommand

        Private _cueSource As CueCollection
        ''' <summary>
        ''' Only searched, never changed, by this command.
        ''' </summary>
        Private ReadOnly _cueVMSource As UniqueObservableList(Of ViewModels.CueVM)
        Private _Name As String = "Duplicate Cue"

        Public Sub New(ByVal cueSource As CueCollection, ByVal cueVMSource As UniqueObservableList(Of ViewModels.CueVM))
            MyBase.New()

            _cueSource = cueSource
            _cueVMSource = cueVMSource
        End Sub

        Protected Overrides ReadOnly Property Name As String
            Get
                Return _Name
            End Get
        End Property

        Protected Overrides Function SecureCanExecute(parameter As Object) As Boolean
            Dim targetVM As ViewModels.CueVM = TryCast(parameter, ViewModels.CueVM)
            Dim targetCue As Cue = TryCast(parameter, Cue)
            ' Either form is accepted; anything else, including Nothing, disables the command.
            Return targetVM IsNot Nothing OrElse targetCue IsNot Nothing
        End Function

        <AuthorizationAspect(PermissionName:="Goable Editor")> _
        Protected Overrides Sub SecureExecute(param As Object)
            If (CanExecute(param)) Then
                Dim targetVM As ViewModels.CueVM = TryCast(param, ViewModels.CueVM)
                Dim targetcue As Cue = TryCast(param, Cue)
                If targetcue Is Nothing Then
                    ' A CueVM is unwrapped to its backing cue, so both kinds of parameter
                    ' duplicate the same model object.
                    targetcue = targetVM.BackingCue
                End If
                Dim dupcue As Cue = DirectCast(targetcue.Duplicate(Nothing), Cue)
                ' The number is set before InsertOrdered runs, so the copy goes into the
                ' collection with its final number.
                dupcue.CueNumber = _cueSource.GetNextNewValidID()
                _cueSource.InsertOrdered(dupcue)
                dupcue.UpdateAllMotorMovementTimes()

                Dim vmToEdit As ViewModels.CueVM = _cueVMSource.FirstOrDefault(Function(c) c.BackingCue Is dupcue)
                If vmToEdit IsNot Nothing Then
                    ' The wrapper is flagged as newly created and opened with an editable editor
                    ' command. This step is skipped if that command's CanExecute refuses the
                    ' wrapper.
                    vmToEdit.IsNewing = True
                    Dim editCommand As ICommand = New Commands.CueCommands.EditMovementOrTriggerCommand(False)
                    If (editCommand.CanExecute(vmToEdit)) Then
                        editCommand.Execute(vmToEdit)
                    End If
                End If
            End If
        End Sub

        Public Overrides Function ToString() As String
            Return "Duplicate Cue Command"

        End Function

    End Class

End Namespace
