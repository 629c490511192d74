' Keeps a working copy of an OSC messenger movement's message, both as text and as a parsed
' Message, taken from the movement's OSCMessageSpike position. SaveChanges writes both into that
' spike, and CancelChanges reloads them. Setting the text builds a new parsed Message. The library
' command chooses a message in a dialog and feeds its text through that same setter.
Imports System.Windows.Controls
Imports System.Windows.Input
Imports Zenletix.SpikemarkCore
Imports Zenletix.SpikemarkCore.Movements
Imports Zenletix.SpikemarkCore.OpenSoundControl
Imports Zenletix.SpikemarkWPF.Commands
Imports Zenletix.SpikemarkWPF.ViewModels.Stagehands

Namespace ViewModels.Movements
    Public Class OscMessengerMovementEditorVM
        Inherits MovementEditorVM

        Private ReadOnly _backingMove As OSCMessengerMovement
        Public Overrides ReadOnly Property BackingStagehandVm As StagehandVM
            Get
                Return _backingStagehandVm
            End Get
        End Property
        Private ReadOnly _backingStagehandVm As OscMessengerVM

        Public Overrides ReadOnly Property WindowTitle As String = "OSC Messenger Movement Editor"

        Public ReadOnly Property LoadOscLibraryCmd As ICommand = New LoadOscLibraryCommand(Me)

        ''' <summary>
        ''' The movement's Position must be an OSCMessageSpike, or the casts throw. Fields are set
        ''' directly, so the stored Message is kept as it is instead of being reparsed.
        ''' </summary>
        Public Sub New(oscMovementVM As OscMessengerMovementVM)
            MyBase.New(oscMovementVM)
            _backingMove = oscMovementVM.BackingOscMovement
            _backingStagehandVm = New OscMessengerVM(_backingMove.OSCStagehand, Nothing)
            _MessageString = CType(_backingMove.Position, OSCMessageSpike).MessageString
            _oscMessage = CType(_backingMove.Position, OSCMessageSpike).OSCMessage
        End Sub


        Public Overridable Property MessageString As String
            Get
                Return _MessageString
            End Get
            Set(value As String)
                ' A new Message with the address "/" is filled from the text by ParseString, so
                ' text and parsed message change together. Unchanged text does nothing.
                If value <> _MessageString Then
                    _MessageString = value

                    Dim msg = New Message("/")
                    msg.ParseString(MessageString)
                    OSCMessage = msg

                    NotifyPropertyChanged("MessageString")
                End If
            End Set
        End Property

        Public Overridable Property OSCMessage As Message
            Get
                Return _oscMessage
            End Get
            Set(value As Message)
                ' Compares by reference: a new instance with identical content still counts as a
                ' change.
                If value IsNot _oscMessage Then
                    _oscMessage = value
                    NotifyPropertyChanged("OSCMessage")
                End If
            End Set
        End Property

        Public Overrides Function GetEditorControl() As ContentControl
            Dim control As New OscMessengerMovementEditorControl()
            control.DataContext = Me
            Return control
        End Function


        ''' <summary>
        ''' Writes into the existing spike object instead of replacing the movement's Position.
        ''' </summary>
        Public Overrides Sub SaveChanges()
            Dim oscposition = CType(_backingMove.Position, OSCMessageSpike)
            oscposition.MessageString = MessageString
            oscposition.OSCMessage = OSCMessage
        End Sub

        ''' <summary>
        ''' The text setter reparses only when the text differs; the stored Message is assigned
        ''' afterwards and replaces any reparsed one.
        ''' </summary>
        Public Overrides Sub CancelChanges()
            Dim oscposition = CType(_backingMove.Position, OSCMessageSpike)
            MessageString = oscposition.MessageString
            OSCMessage = oscposition.OSCMessage
        End Sub

        Private _MessageString As String
        Private _oscMessage As Message


    End Class

    Class LoadOscLibraryCommand
        Inherits BaseCommand
        Private _vm As OscMessengerMovementEditorVM

        Public Sub New(vm As OscMessengerMovementEditorVM)
            _vm = vm
        End Sub


        Public Overrides Function CanExecute(parameter As Object) As Boolean
            Return True
        End Function


        ''' <summary>
        ''' Cancelling the dialog leaves the message unchanged. A chosen command goes through
        ''' MessageString, so it is parsed the same way as typed text.
        ''' </summary>
        Public Overrides Sub Execute(param As Object)
            Dim dialog = New OSCCommandLibraryDialog(_vm.BackingStagehandVm.BackingStagehand)
            dialog.ShowDialog()
            If dialog.DialogResult Then
                _vm.MessageString = dialog.SelectedCommand.MessageString()
            End If
        End Sub

    End Class

End Namespace
