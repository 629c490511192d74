' Base for file commands that holds the show and the stagehand view-model list for derived
' commands, plus a helper that closes a window unless it is the MainWindow.
Option Explicit On
Option Strict On
Option Compare Binary
Imports System.Windows
Imports System.Windows.Controls
Imports ZENLETIX.DataStructures
Imports ZENLETIX.Logging
Imports Zenletix.SpikemarkCore
Imports Zenletix.SpikemarkWPF.ViewModels


Namespace Commands.FileCommands

    Public MustInherit Class BaseFileCommand
        Inherits SecuredCommand

        Protected _show As Show
        Protected _stagehandSource As UniqueObservableList(Of ViewModels.Stagehands.StagehandVM)
        Public Sub New(
            ByVal show As Show,
            ByVal stagehandSource As UniqueObservableList(Of ViewModels.Stagehands.StagehandVM)
        )
            MyBase.New()

            _show = show
            _stagehandSource = stagehandSource

        End Sub

        Protected Sub CloseAnyButMainWindow(
            ByVal form As Window
        )
            ' A Nothing form is not a MainWindow, so it would reach Close; callers must pass a
            ' real window.
            If (Not TypeOf form Is MainWindow) Then
                form.Close()
            End If
        End Sub

    End Class

End Namespace
