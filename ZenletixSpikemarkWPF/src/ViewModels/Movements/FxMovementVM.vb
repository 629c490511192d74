' Wraps an FxMovement for WPF binding. For each of four outputs it exposes a name, a visibility,
' an ON/OFF word and a colour, all worked out from the movement's Position spike each time they
' are read. The constructor stores the movement, builds a paste command aimed at this instance,
' and subscribes to property changes on both the movement's Fx and the movement itself.
' Output-name changes on the Fx are passed on one for one. A Position or Value change on the
' movement raises notifications for all twelve derived output properties, so bindings read them
' again.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Input
Imports Zenletix.SpikemarkCore
Imports Zenletix.SpikemarkCore.Movements
Imports Zenletix.SpikemarkCore.Spikes
Imports Zenletix.SpikemarkCore.Stagehand
Imports Zenletix.SpikemarkWPF.ViewModels.Stagehands
Imports Zenletix.SpikemarkWPF.Commands.CueCommands

Namespace ViewModels.Movements
Public Class FxMovementVM
    Inherits MovementVM

    ''' <summary>
    ''' Each OutputNColor property compares its output's word against OUTPUT_ON_WORD, so changing
    ''' this word keeps the text and the colour choice in step.
    ''' </summary>
    Private Const OUTPUT_ON_WORD As String = "ON"
    Private Const OUTPUT_OFF_WORD As String = "OFF"

    ''' <summary>
    ''' These colour strings are in #AARRGGBB form and are returned to the view unchanged for it to
    ''' convert.
    ''' </summary>
    Private Const OUTPUT_ON_COLOUR As String = "#FFA0D68A"
    Private Const OUTPUT_OFF_COLOUR As String = "#FFE6594F"

    Private _PasteCmd As ICommand
    Private _BackingFxMovement As FxMovement
#Region "Constructor"

    Public Sub New(ByVal movement As FxMovement, ByVal stagehandSource As IList(Of StagehandVM), ByVal pbManager As IPlaybackManager,
                   Optional ByVal isReadOnly As Boolean = False)
        MyBase.New(movement, stagehandSource, pbManager, isReadOnly)
        ' PasteCmd is assigned through the overridden property after the base constructor has run,
        ' and the command holds a reference to this view model.
        PasteCmd = New PasteSameGoableCommand(Of FxMovementVM)(Me)
        _BackingFxMovement = movement

        ' Subscribing to the Fx, not only the movement, lets renamed outputs update their labels;
        ' the handler filters by property name.
        AddHandler movement.Fx.PropertyChanged, AddressOf HandleFxPropertyChanged
        AddHandler movement.PropertyChanged, AddressOf HandleMovementPropertyChanged

    End Sub

#End Region

    Public ReadOnly Property BackingFxMovement As FxMovement
        Get
            Return _BackingFxMovement
        End Get
    End Property

    ''' <summary>
    ''' Returns the inherited StagehandVM typed as FxVM, so the conversion happens on read and
    ''' expects the stagehand view model given for this movement to be an FxVM.
    ''' </summary>
    Public ReadOnly Property FxVM As FxVM
        Get
            Return StagehandVM
        End Get
    End Property


    Public Overrides Property PasteCmd As ICommand
        Get
            Return _PasteCmd
        End Get
        Set(ByVal value As ICommand)
            _PasteCmd = value
        End Set
    End Property

    ''' <summary>
    ''' Position is fetched from the backing movement on every read, so no output property caches a
    ''' value; HandleMovementPropertyChanged is what tells bindings to read them again.
    ''' </summary>
    Public ReadOnly Property Position As FxSpike
        Get
            Return BackingFxMovement.Position
        End Get

    End Property

#Region "Display Properties"
    Public ReadOnly Property Output1Name As String
        Get
            Return BackingFxMovement.Fx.Output1Name
        End Get
    End Property

    ''' <summary>
    ''' Visible for both Activated and Clear. Any other SwitchState hides the output, so it reads as
    ''' not part of this movement.
    ''' </summary>
    Public ReadOnly Property Output1InMovement As Visibility
        Get
            If Position.Output1 = SwitchState.Activated Then
                Return Visibility.Visible
            ElseIf Position.Output1 = SwitchState.Clear Then
                Return Visibility.Visible
            Else
                Return Visibility.Hidden
            End If
        End Get
    End Property

    ''' <summary>
    ''' Only Activated gives "ON". Every other state reads "OFF", including states whose output is hidden.
    ''' </summary>
    Public ReadOnly Property Output1 As String
        Get
            If Position.Output1 = SwitchState.Activated Then
                Return OUTPUT_ON_WORD
            Else
                Return OUTPUT_OFF_WORD
            End If
        End Get
    End Property

    ''' <summary>
    ''' The colour comes from the Output1 word, not from SwitchState directly: Activated gives "ON"
    ''' and the ON colour, while Clear gives "OFF" and the OFF colour even though the output is
    ''' visible.
    ''' </summary>
    Public ReadOnly Property Output1Color As String
        Get
            If Output1 = OUTPUT_ON_WORD Then
                Return OUTPUT_ON_COLOUR
            Else
                Return OUTPUT_OFF_COLOUR
            End If
        End Get
    End Property

    Public ReadOnly Property Output2Name As String
        Get
            Return BackingFxMovement.Fx.Output2Name
        End Get
    End Property

    ''' <summary>
    ''' Same visibility rule as Output1InMovement, applied to the second output; outputs 3 and 4
    ''' follow it too.
    ''' </summary>
    Public ReadOnly Property Output2InMovement As Visibility
        Get
            If Position.Output2 = SwitchState.Activated Then
                Return Visibility.Visible
            ElseIf Position.Output2 = SwitchState.Clear Then
                Return Visibility.Visible
            Else
                Return Visibility.Hidden
            End If
        End Get
    End Property

    Public ReadOnly Property Output2 As String
        Get
            If Position.Output2 = SwitchState.Activated Then
                Return OUTPUT_ON_WORD
            Else
                Return OUTPUT_OFF_WORD
            End If
        End Get
    End Property

    Public ReadOnly Property Output2Color As String
        Get
            If Output2 = OUTPUT_ON_WORD Then
                Return OUTPUT_ON_COLOUR
            Else
                Return OUTPUT_OFF_COLOUR
            End If
        End Get
    End Property

    Public ReadOnly Property Output3Name As String
        Get
            Return BackingFxMovement.Fx.Output3Name
        End Get
    End Property

    Public ReadOnly Property Output3InMovement As Visibility
        Get
            If Position.Output3 = SwitchState.Activated Then
                Return Visibility.Visible
            ElseIf Position.Output3 = SwitchState.Clear Then
                Return Visibility.Visible
            Else
                Return Visibility.Hidden
            End If
        End Get
    End Property

    Public ReadOnly Property Output3 As String
        Get
            If Position.Output3 = SwitchState.Activated Then
                Return OUTPUT_ON_WORD
            Else
                Return OUTPUT_OFF_WORD
            End If
        End Get
    End Property

    Public ReadOnly Property Output3Color As String
        Get
            If Output3 = OUTPUT_ON_WORD Then
                Return OUTPUT_ON_COLOUR
            Else
                Return OUTPUT_OFF_COLOUR
            End If
        End Get
    End Property

    Public ReadOnly Property Output4Name As String
        Get
            Return BackingFxMovement.Fx.Output4Name
        End Get
    End Property

    Public ReadOnly Property Output4InMovement As Visibility
        Get
            If Position.Output4 = SwitchState.Activated Then
                Return Visibility.Visible
            ElseIf Position.Output4 = SwitchState.Clear Then
                Return Visibility.Visible
            Else
                Return Visibility.Hidden
            End If
        End Get
    End Property

    Public ReadOnly Property Output4 As String
        Get
            If Position.Output4 = SwitchState.Activated Then
                Return OUTPUT_ON_WORD
            Else
                Return OUTPUT_OFF_WORD
            End If
        End Get
    End Property

    Public ReadOnly Property Output4Color As String
        Get
            If Output4 = OUTPUT_ON_WORD Then
                Return OUTPUT_ON_COLOUR
            Else
                Return OUTPUT_OFF_COLOUR
            End If
        End Get
    End Property

#End Region

    ' create an editor corresponding to the current view model type
    Public Overrides Function GetEditorVM() As BaseGoableEditorVM
        ' The editor is built around this view model, so edits it makes reach the same backing
        ' FxMovement.
        Return New FxMovementEditorVM(Me)
    End Function

#Region "Update"

    ''' <summary>
    ''' Only the four output-name changes are passed on, since names are the only Fx values this
    ''' view model shows; other Fx property changes are ignored.
    ''' </summary>
    Private Sub HandleFxPropertyChanged(ByVal sender As Object, ByVal e As System.ComponentModel.PropertyChangedEventArgs)
        If e.PropertyName = "Output1Name" Then
            NotifyPropertyChanged("Output1Name")
        End If

        If e.PropertyName = "Output2Name" Then
            NotifyPropertyChanged("Output2Name")
        End If

        If e.PropertyName = "Output3Name" Then
            NotifyPropertyChanged("Output3Name")
        End If

        If e.PropertyName = "Output4Name" Then
            NotifyPropertyChanged("Output4Name")
        End If
    End Sub

    Private Sub HandleMovementPropertyChanged(ByVal sender As Object, ByVal e As PropertyChangedEventArgs)
        ' Position is re-raised under the same name because this view model exposes a Position
        ' property that reads straight through.
        If e.PropertyName = "Position" Then
            NotifyPropertyChanged("Position")
        End If

        ' Both Value and Position trigger the refresh because all twelve Output properties are
        ' computed from Position and hold no state that could raise a change on its own.
        If e.PropertyName = "Value" Or e.PropertyName = "Position" Then
            'pass in a name to ensure the notification gets sent
            NotifyPropertyChanged("Output1")
            NotifyPropertyChanged("Output2")
            NotifyPropertyChanged("Output3")
            NotifyPropertyChanged("Output4")
            NotifyPropertyChanged("Output1Color")
            NotifyPropertyChanged("Output2Color")
            NotifyPropertyChanged("Output3Color")
            NotifyPropertyChanged("Output4Color")
            NotifyPropertyChanged("Output1InMovement")
            NotifyPropertyChanged("Output2InMovement")
            NotifyPropertyChanged("Output3InMovement")
            NotifyPropertyChanged("Output4InMovement")
        End If

    End Sub

#End Region

End Class
End Namespace
