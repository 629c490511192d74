' Saves options on the SpikemarkOptionsViewModel passed as the command parameter. Unlike the
' secured commands, it derives from BaseCommand and carries no permission attribute.
Option Explicit On
Option Compare Binary
Option Strict On
Imports System

Imports Zenletix.SpikemarkWPF.ViewModels
Imports Zenletix.SpikemarkCore

Namespace Commands.FileCommands

    Public Class SaveSpikemarkOptionsCommand
        Inherits BaseCommand

        Public Sub New()
            MyBase.New()
        End Sub

        Public Overrides Function CanExecute(ByVal parameter As Object) As Boolean
            Return True
        End Function

        Public Overrides Sub Execute(ByVal param As Object)

            Dim vm As SpikemarkOptionsViewModel = TryCast(param, SpikemarkOptionsViewModel)
            ' Any other parameter, including Nothing, is ignored silently, although CanExecute
            ' still returns True.
            If (vm IsNot Nothing) Then
                vm.SaveOptions()
            End If

        End Sub

    End Class

End Namespace
