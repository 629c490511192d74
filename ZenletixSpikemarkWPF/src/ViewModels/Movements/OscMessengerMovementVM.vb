' Wraps an OSC messenger movement for the view, exposing its OSCMessageSpike position, a fixed
' action label and a fresh editor view model. The constructor passes the movement, stagehand list
' and playback manager to MovementVM. It then listens to the movement so that a Position change is
' re-raised under the same name for bindings.
Imports Zenletix.SpikemarkCore
Imports Zenletix.SpikemarkCore.Movements
Imports Zenletix.SpikemarkWPF.Commands.CueCommands
Imports Zenletix.SpikemarkWPF.ViewModels.Stagehands
Imports System.ComponentModel
Imports System.Windows.Input

Namespace ViewModels.Movements
    Public Class OscMessengerMovementVM
        Inherits MovementVM

        ''' <summary>
        ''' The command receives this instance through Me; VB runs this initializer after MyBase.New
        ''' and before the rest of the constructor body.
        ''' </summary>
        Public Overrides Property PasteCmd As ICommand = New PasteSameGoableCommand(Of OscMessengerMovementVM)(Me)

        Private _BackingOscMovement As OSCMessengerMovement
        ''' <summary>
        ''' Never assigned again in this class, so ActionLabel always reads sends and raises no
        ''' change notification.
        ''' </summary>
        Private _ActionLabel As String = "sends"

        Public Sub New(movement As OSCMessengerMovement, stagehandSource As IList(Of StagehandVM), pbManager As IPlaybackManager, Optional isReadOnly As Boolean = False)
            MyBase.New(movement, stagehandSource, pbManager, isReadOnly)
            _BackingOscMovement = movement
            AddHandler BackingOscMovement.PropertyChanged, AddressOf HandleBackingMovePropertyChanged
        End Sub

        Public ReadOnly Property BackingOscMovement As OSCMessengerMovement
            Get
                Return _BackingOscMovement
            End Get
        End Property

        ''' <summary>
        ''' Returns the base class's StagehandVM typed as an OscMessengerVM.
        ''' </summary>
        Public ReadOnly Property OscMessengerVM As OscMessengerVM
            Get
                Return StagehandVM
            End Get
        End Property

        Public ReadOnly Property Position As OSCMessageSpike
            Get
                Return _BackingOscMovement.Position
            End Get
        End Property

        Public ReadOnly Property ActionLabel As String
            Get
                Return _ActionLabel
            End Get
        End Property

        ''' <summary>
        ''' Each call builds a new editor around this view model.
        ''' </summary>
        Public Overrides Function GetEditorVM() As BaseGoableEditorVM
            Return New OscMessengerMovementEditorVM(Me)
        End Function

        Public Overrides Function ToString() As String
            Dim pos As OSCMessageSpike = _BackingOscMovement.Position
            ' The text names only the stagehand: OSC Messenger, the stagehand name, then
            ' viewmodel.
            Return String.Format("OSC Messenger {0} viewmodel", StagehandName)
        End Function

#Region "Event Handlers"
        Private Sub HandleBackingMovePropertyChanged(sender As Object, ByVal e As System.ComponentModel.PropertyChangedEventArgs)
            ' Only Position is forwarded; other movement property changes raise nothing here.
            Select Case e.PropertyName
                Case "Position"
                    NotifyPropertyChanged("Position")
            End Select
        End Sub
#End Region

    End Class
End Namespace
