' Holds the selected workspace as an integer and raises PropertyChanged only when the value
' actually changes.
Imports Zenletix.SpikemarkWPF.ViewModels

Namespace Models

    Public Class WorkspaceManager
        Inherits BaseViewModel

        Private _workspaceId As Integer

        Public Enum Workspaces
            Cue
            Jog
            Preset
        End Enum

        Public Sub New()
            MyBase.New(False)

            ' The enum's default values are Cue=0, Jog=1 and Preset=2. Setting the value here
            ' raises one notification, because the field starts at 0.
            Me.WorkspaceId = 1
        End Sub

        Public Property WorkspaceId As Integer
            Get
                Return _workspaceId
            End Get
            Set(value As Integer)
                If _workspaceId <> value Then
                    _workspaceId = value
                    NotifyPropertyChanged(NameOf(WorkspaceId))
                End If

            End Set
        End Property

    End Class
End Namespace
