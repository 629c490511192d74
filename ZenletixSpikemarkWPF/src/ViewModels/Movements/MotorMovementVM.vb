' Presents one motor movement for display: labels for the target and previous position, the
' formatted speed, hover texts, and direction wording read from a MotorMovementTextVM built from
' the movement. The constructor subscribes to the motor, its position and the movement itself; the
' handlers either rebuild the text view model or raise notifications for the labels that depend on
' the changed value, so bound views stay current. ShowMotorPositionAsPreviousPosition switches the
' previous position from the movement's previous spike to the motor's live position.
' GetPositionLabelFromSpike is shared with subclasses such as LockedGroupMovementVM, which
' override PreviousPosition and the paste command.
Imports System.Windows
Imports System.Windows.Media
Imports Zenletix.SpikemarkCore.Movements
Imports Zenletix.SpikemarkCore.Spikes
Imports Zenletix.SpikemarkWPF.ViewModels.Stagehands
Imports System.Windows.Input


Namespace ViewModels.Movements

    <Serializable>
    Public Class MotorMovementVM
        Inherits MovementVM

        Public ReadOnly Property BackingMotorMovement As MotorMovement

        Public Sub New(movement As MotorMovement, stagehandSource As IList(Of StagehandVM), pbManager As Zenletix.SpikemarkCore.IPlaybackManager, Optional isReadOnly As Boolean = False)
            MyBase.New(movement, stagehandSource, pbManager, isReadOnly)
            PasteCmd = New Commands.CueCommands.PasteSameGoableCommand(Of MotorMovementVM)(Me)
            _BackingMotorMovement = movement
            ' TextVM is assigned after the backing movement is set, and its private setter raises
            ' Direction, DirectionColor and Verb with it.
            TextVM = New MotorMovementTextVM(movement)
            ' These are ordinary strong subscriptions, so the motor, its position and the movement
            ' each hold a reference to this view model while subscribed.
            AddHandler movement.Motor.PropertyChanged, AddressOf HandleMotorPropertyChanged
            AddHandler movement.Motor.Position.PropertyChanged, AddressOf HandlePositionPropertyChanged
            AddHandler movement.PropertyChanged, AddressOf HandleMovementPropertyChanged
        End Sub

        Public Overridable ReadOnly Property Direction As String
            Get
                Return TextVM.Direction
            End Get
        End Property

        Public Overridable ReadOnly Property DirectionColor As SolidColorBrush
            Get
                Return TextVM.DirectionColor
            End Get
        End Property

        ''' <summary>
        ''' Overridden as an auto-property so that subclasses can assign their own typed command in
        ''' their constructors.
        ''' </summary>
        Public Overrides Property PasteCmd As ICommand

        ''' <summary>
        ''' Raises no change notification, so it must be set before PreviousPosition and
        ''' IsFirstMovement are read.
        ''' </summary>
        Property ShowMotorPositionAsPreviousPosition As Boolean = False

        ''' <summary>
        ''' Returns a visibility despite its name: Visible whenever the live motor position is
        ''' shown, otherwise Hidden when the movement has no previous motor movement.
        ''' </summary>
        Public ReadOnly Property IsFirstMovement As Visibility
            Get
                If ShowMotorPositionAsPreviousPosition Then
                    Return Visibility.Visible
                End If
                'if there is no previous action, hide the previous action label
                If BackingMotorMovement.GetPreviousMotorMovement Is Nothing Then
                    Return Visibility.Hidden
                Else
                    Return Visibility.Visible
                End If
            End Get
        End Property

        Public ReadOnly Property MotorVM As MotorVM
            Get
                Return StagehandVM
            End Get
        End Property

        Public ReadOnly Property TargetPosition As String
            Get
                Return GetPositionLabelFromSpike(BackingMotorMovement.Position)
            End Get
        End Property

        Public Overridable ReadOnly Property PreviousPosition As String
            Get
                ' The live reading replaces the spike label, so the previous position follows the
                ' motor instead of the earlier movement's target.
                If ShowMotorPositionAsPreviousPosition Then
                    Return MotorVM.PositionVM.Current
                Else
                    Return GetPositionLabelFromSpike(BackingMotorMovement.GetPreviousPositionAsSpike)
                End If

            End Get
        End Property

        Public ReadOnly Property Speed As String
            Get
                ' The "0,0.0" format groups thousands and keeps one decimal, so 1234.56 becomes
                ' "1,234.6"; the unit symbol then comes from the motor position's units, followed
                ' by "/s".
                Dim speedText As String = BackingMotorMovement.Speed.ToString("0,0.0")
                Return $"{speedText}{Zenletix.SpikemarkCore.Position.ConvertEnumToSymbol(BackingMotorMovement.Motor.Position.Units)}/s"
            End Get
        End Property

        Private _textVM As MotorMovementTextVM
        Public Property TextVM As MotorMovementTextVM
            Get
                Return _textVM
            End Get
            Private Set(value As MotorMovementTextVM)
                ' Compares references, so each newly built MotorMovementTextVM counts as a change
                ' and refreshes the dependent labels.
                If value IsNot _textVM Then
                    _textVM = value
                    NotifyPropertyChanged("TextVM")
                    NotifyPropertyChanged("Direction")
                    NotifyPropertyChanged("DirectionColor")
                    NotifyPropertyChanged("Verb")
                End If
            End Set
        End Property

        Public ReadOnly Overridable Property Verb As String
            Get
                Return TextVM.Verb
            End Get
        End Property

        Public ReadOnly Property HoverHelpText As String
            Get
                ' Builds "From:<previous> To:<target>": a named spike shows its name with the
                ' value in brackets, an unnamed one shows only the value with two decimals and the
                ' motor's unit symbol, and a missing spike leaves its side empty.
                Dim previous As String = ""
                Dim previousSpike = BackingMotorMovement.GetPreviousPositionAsSpike()
                If previousSpike IsNot Nothing Then
                    If previousSpike.Name = "" Then
                        previous = $"{previousSpike.Value.ToString("0,0.00")}{MotorVM.PositionVM.PositionSymbol}"
                    Else
                        previous = $"{previousSpike.Name} ({previousSpike.Value.ToString("0,0.00")}{MotorVM.PositionVM.PositionSymbol}) "
                    End If
                End If

                Dim current As String = ""
                Dim currentSpike = BackingMotorMovement.Position
                If currentSpike IsNot Nothing Then
                    If currentSpike.Name = "" Then
                        current = $"{currentSpike.Value.ToString("0,0.00")}{MotorVM.PositionVM.PositionSymbol} "
                    Else
                        current = $"{currentSpike.Name} ({currentSpike.Value.ToString("0,0.00")}{MotorVM.PositionVM.PositionSymbol})"
                    End If
                End If

                Return $"From:{previous} To:{current}"
            End Get
        End Property

        Public ReadOnly Property PreviousHoverHelpText As String
            Get
                ' Same spike formatting as HoverHelpText, but for the previous side only, with the
                ' value following the name without brackets.
                Dim previousSpike = BackingMotorMovement.GetPreviousPositionAsSpike()
                If previousSpike IsNot Nothing Then
                    If previousSpike.Name = "" Then
                        Return $"{previousSpike.Value.ToString("0,0.00")}{MotorVM.PositionVM.PositionSymbol}"
                    Else
                        Return $"{previousSpike.Name} {previousSpike.Value.ToString("0,0.00")}{MotorVM.PositionVM.PositionSymbol}"
                    End If
                Else
                    Return ""
                End If
            End Get
        End Property

        Public ReadOnly Property TargetHoverHelpText As String
            Get
                ' Same as PreviousHoverHelpText but for the movement's own target spike.
                Dim currentSpike = BackingMotorMovement.Position
                If currentSpike IsNot Nothing Then
                    If currentSpike.Name = "" Then
                        Return $"{currentSpike.Value.ToString("0,0.00")}{MotorVM.PositionVM.PositionSymbol} "
                    Else
                        Return $"{currentSpike.Name} {currentSpike.Value.ToString("0,0.00")}{MotorVM.PositionVM.PositionSymbol}"
                    End If
                Else
                    Return ""
                End If
            End Get
        End Property

        Public Overrides Function GetEditorVM() As BaseGoableEditorVM
            ' Builds a new editor on every call, passing this view model and its playback manager.
            Return New MotorMovementEditorVM(Me, PlaybackManager)
        End Function

        Protected Function GetPositionLabelFromSpike(positionSpike As Spike) As String
            ' A name of Nothing also counts as empty under VB string comparison; an unnamed spike
            ' at 1500 gives "1,500.00", and a named one gives only its name.
            If positionSpike Is Nothing Then
                Return ""
            ElseIf positionSpike.Name = "" Then
                Return positionSpike.Value.ToString("0,0.00")
            Else
                Return positionSpike.Name
            End If
        End Function

        Private Sub HandleMotorPropertyChanged(sender As Object, e As System.ComponentModel.PropertyChangedEventArgs)
            ' The text view model is rebuilt only for an AxisType change, and its setter then
            ' refreshes Direction, DirectionColor and Verb.
            If e.PropertyName = "AxisType" Then
                TextVM = New MotorMovementTextVM(BackingMotorMovement)
            End If
        End Sub

        Private Sub HandlePositionPropertyChanged(sender As Object, e As System.ComponentModel.PropertyChangedEventArgs)
            ' Speed includes the unit symbol, so a units change refreshes it along with the target
            ' label.
            If e.PropertyName = "Units" Then
                NotifyPropertyChanged("TargetPosition")
                NotifyPropertyChanged("Speed")
            End If
        End Sub

        Private Sub HandleMovementPropertyChanged(sender As Object, e As System.ComponentModel.PropertyChangedEventArgs)
            ' A new target position rebuilds the text view model, whose setter refreshes the
            ' direction wording, before the target label is raised.
            If e.PropertyName = "Position" Then
                TextVM = New MotorMovementTextVM(BackingMotorMovement)
                NotifyPropertyChanged("TargetPosition")
            End If

            If e.PropertyName = "Speed" Then
                NotifyPropertyChanged("Speed")
            End If

            ' Ramp or total time changes also rebuild the text view model and refresh the previous
            ' position label.
            If e.PropertyName = "AccelRampTime" OrElse e.PropertyName = "DecelRampTime" OrElse e.PropertyName = "TotalTime" Then
                TextVM = New MotorMovementTextVM(BackingMotorMovement)
                NotifyPropertyChanged("TotalTime")
                NotifyPropertyChanged("PreviousPosition")
            End If

            ' A TotalTime change matches both this check and the one above, so TotalTime is raised
            ' twice, and IsFirstMovement is raised as well.
            If e.PropertyName = "TotalTime" Then
                NotifyPropertyChanged("TotalTime")
                NotifyPropertyChanged("IsFirstMovement")
            End If
        End Sub

        Public Overrides Function ToString() As String
            ' Built from StagehandName and the current target label, so the text follows any later
            ' change of target.
            Return $"Movement for {StagehandName} moving to {TargetPosition} viewmodel"
        End Function

    End Class

End Namespace
