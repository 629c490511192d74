' View models around a MessengerMovement: UdpMessengerMovementVM shows the movement in the cue
' list, and UdpMessengerMovementEditorVM edits its message. The display model listens to the
' movement's PropertyChanged and re-raises Position, so bindings on the MessengerSpike refresh.
' GetEditorVM builds a fresh editor, which copies the spike's message into its own Message
' property. Edits stay in that copy until SaveChanges writes it to the spike, and CancelChanges
' reloads it from the spike.
Imports System.ComponentModel
Imports System.Windows.Controls
Imports System.Windows.Input
Imports Zenletix.SpikemarkCore
Imports Zenletix.SpikemarkCore.Movements
Imports Zenletix.SpikemarkCore.SpikemarkActions
Imports Zenletix.SpikemarkWPF.Commands.CueCommands
Imports Zenletix.SpikemarkWPF.Controls.CueList
Imports Zenletix.SpikemarkWPF.ViewModels.Stagehands

Namespace ViewModels.Movements

    Public Class UdpMessengerMovementVM
        Inherits MovementVM

        ''' <summary>
        ''' Reference to the backing UDP movement. Used to store the UDP message.
        ''' </summary>
        Private _BackingUdpMovement As MessengerMovement


        ''' <summary>
        ''' Requires a non-null movement, because the subscription below dereferences it.
        ''' </summary>
        Public Sub New(ByVal movement As MessengerMovement, ByVal stagehandSource As IList(Of StagehandVM),
                       ByVal pbManager As IPlaybackManager, Optional isReadOnly As Boolean = False)
            MyBase.New(movement, stagehandSource, pbManager, isReadOnly)

            Me._BackingUdpMovement = movement
            ' The field must be assigned first, because BackingUdpMovement reads it. The
            ' subscription lets position changes on the model reach this view model's bindings.
            AddHandler BackingUdpMovement.PropertyChanged, AddressOf HandleBackingMovePropertyChanged
        End Sub

#Region "Create a custom paste for udp vm's because there is no stagehand list."

        ''' <summary>
        ''' The initializer runs during construction, after the base constructor, so the command is
        ''' bound to this instance.
        ''' </summary>
        Public Overrides Property PasteCmd As ICommand = New PasteSameGoableCommand(Of UdpMessengerMovementVM)(Me)

#End Region


        Public ReadOnly Property BackingUdpMovement() As MessengerMovement
            Get
                Return Me._BackingUdpMovement
            End Get
        End Property

        Public ReadOnly Property Position() As MessengerSpike
            Get
                ' CType gives Nothing for a null position and throws InvalidCastException when the
                ' position is another spike type.
                Return CType(BackingUdpMovement.Position, MessengerSpike)
            End Get
        End Property

        Private _ActionLabel As String = "sends"
        Public ReadOnly Property ActionLabel() As String
            Get
                Return Me._ActionLabel
            End Get
        End Property

        Public Overrides Function GetEditorVM() As BaseGoableEditorVM
            ' Each call builds a new editor, so each editing session starts from the spike's
            ' current message.
            Return New UdpMessengerMovementEditorVM(Me)
        End Function

        ''' <summary>
        ''' Only Position is forwarded; other property changes on the movement are ignored here.
        ''' </summary>
        Private Sub HandleBackingMovePropertyChanged(ByVal sender As Object, ByVal e As PropertyChangedEventArgs)
            If e.PropertyName = "Position" Then
                NotifyPropertyChanged("Position")
            End If
        End Sub

    End Class

End Namespace


Namespace ViewModels.Movements

    Public Class UdpMessengerMovementEditorVM
        Inherits MovementEditorVM

        Private ReadOnly _backingMove As MessengerMovement

        Private ReadOnly _backingStagehandVm As UdpMessengerVM

        Public Overrides ReadOnly Property BackingStagehandVm() As Stagehands.StagehandVM
            Get
                Return Me._backingStagehandVm
            End Get
        End Property

        Private _WindowTitle As String = "UDP Messenger Movement Editor"

        Public Overrides ReadOnly Property WindowTitle() As String
            Get
                Return Me._WindowTitle
            End Get
        End Property

        Public Sub New(ByVal udpMovementVM As UdpMessengerMovementVM)
            MyBase.New(udpMovementVM)

            ' Throws InvalidCastException if the wrapped movement is not a MessengerMovement.
            Me._backingMove = CType(udpMovementVM.BackingMovement, MessengerMovement)

            ' A separate stagehand view model is built around the movement's messenger for the
            ' editor, with Nothing as its second argument.
            Me._backingStagehandVm = New Stagehands.UdpMessengerVM(Me._backingMove.Messenger, Nothing)

            ' Working copy of the message. Reading it needs Position to be a non-null
            ' MessengerSpike.
            Me._message = udpMovementVM.Position.Message
        End Sub

        Private _message As String

        Public Property Message() As String
            Get
                Return Me._message
            End Get
            Set(ByVal value As String)
                Me._message = value
                ' Raised on every set, even when the value is unchanged.
                NotifyPropertyChanged("Message")
            End Set
        End Property


        Public Overrides Function GetEditorControl() As ContentControl
            Return New UdpMessengerMovementEditorControl() With {.DataContext = Me}
        End Function

        Public Overrides Sub SaveChanges()
            ' This is the only place where the edited text reaches the spike.
            CType(Me._backingMove.Position, MessengerSpike).Message = Message
        End Sub

        Public Overrides Sub CancelChanges()
            ' Goes through the Message setter so bound controls refresh with the restored text.
            Message = CType(Me._backingMove.Position, MessengerSpike).Message
        End Sub

    End Class

End Namespace
