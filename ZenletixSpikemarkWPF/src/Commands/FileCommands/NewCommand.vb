' Turns the current show into a fresh one with four playbacks and one cue, after first letting the
' user deal with unsaved changes. SecureExecute is the entry point. A dirty show goes through
' HandleDirtyShow, which can stop the command; a clean show is cleared directly. Other windows are
' then closed and a new showstopper is created, and the load handlers run before the defaults are
' added. The command is disabled while the show's stagehands are connecting to all.
Imports ZENLETIX.Logging
Imports Zenletix.SpikemarkCore
Imports Zenletix.SpikemarkCore.Auth.Aspects
Imports Zenletix.SpikemarkWPF.ViewModels
Imports Zenletix.SpikemarkWPF.ViewModels.Stagehands

Namespace Commands.FileCommands
    Public Class NewCommand
        Inherits BaseFileCommand

        ''' <summary>
        ''' The base keeps both values; this class reads them back as _show and _stagehandSource and
        ''' hands them on to the save commands.
        ''' </summary>
        Public Sub New(show As Show, stagehandSource As ZENLETIX.DataStructures.UniqueObservableList(Of StagehandVM))
            MyBase.New(show, stagehandSource)
        End Sub

        Private _name As String = "New Show"
        ''' <summary>
        ''' VB names are case-insensitive, so the _Name returned below is this same field.
        ''' </summary>
        Protected Overrides ReadOnly Property Name As String
            Get
                Return _Name
            End Get
        End Property

        ''' <summary>
        ''' Returns False for as long as IsConnectingToAll is True, so a new show cannot start
        ''' during that connection step.
        ''' </summary>
        Protected Overrides Function SecureCanExecute(parmeter As Object) As Boolean
            Return Not _show.Stagehands.IsConnectingToAll
        End Function

        <AuthorizationAspect(PermissionName:="New Show")>
        Protected Overrides Sub SecureExecute(parameter As Object)
            ActivityLog.LogInfo(Me, "Executed")
            ' When the command goes on, the show has been cleared on every path: HandleDirtyShow
            ' clears it on Discard or a completed Save, and a clean show is cleared below. A False
            ' result from HandleDirtyShow leaves the show and windows untouched.
            If _show.IsDirty Then
                If HandleDirtyShow() = False Then
                    Exit Sub
                End If
            Else
                _show.ClearShow()
            End If
            For Each item In My.Application.Windows
                CloseAnyButMainWindow(item)
            Next

            _show.NewShowstopper()

            ' The four playbacks and the Cue built with 1 are added after OnShowLoad, so they are
            ' the starting content of the new show.
            _show.OnShowLoad()
            _show.PlaybackManager.AddPlayback()
            _show.PlaybackManager.AddPlayback()
            _show.PlaybackManager.AddPlayback()
            _show.PlaybackManager.AddPlayback()

            _show.Cues.Add(New Cue(1))
        End Sub

        ''' <summary>
        ''' Returns False on Cancel, or when the show still has no file after Save (Save As was
        ''' cancelled). Otherwise Discard and Save both clear the show before returning True. Save
        ''' falls back to Save As when Save cannot run.
        ''' </summary>
        Private Function HandleDirtyShow() As Boolean
            Dim dialog As SaveChangesDialog = New SaveChangesDialog
            dialog.ShowDialog()
            If dialog.SaveResult = SaveChangesDialog.SaveChanges.Cancel Then
                Return False
            ElseIf dialog.SaveResult = SaveChangesDialog.SaveChanges.Discard Then
                _show.ClearShow()
            End If

            ' This is a separate If rather than another ElseIf, so it is reached only when the
            ' result was neither Cancel nor Discard.
            If dialog.SaveResult = SaveChangesDialog.SaveChanges.Save Then
                Dim save As New SaveCommand(_show, _stagehandSource)
                If (save.CanExecute(Nothing)) Then
                    save.Execute(Nothing)
                Else
                    Dim saveAs As New SaveAsCommand(_show, _stagehandSource)
                    saveAs.Execute(Nothing)
                End If
                If String.IsNullOrEmpty(_show.FileName) Then
                    Return False
                End If
                _show.ClearShow()
            End If

            Return True
        End Function

        ''' <summary>
        ''' Fixed label for the command object, distinct from the Name property.
        ''' </summary>
        Public Overrides Function ToString() As String
            Return "New Command"
        End Function

    End Class

End Namespace
