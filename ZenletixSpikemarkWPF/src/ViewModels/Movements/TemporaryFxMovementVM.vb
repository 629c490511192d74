' Presents a temporary effects movement to WPF bindings. It holds four switch outputs, copied from
' the movement's FxSpike position at construction. Each OutputN state drives Boolean views, and
' writing any of those views goes through the OutputN setter, which raises change notifications
' for all related names. Output display names are read live from the movement's Fx stagehand, and
' a weak PropertyChanged subscription relays name changes so bound labels refresh. The shown
' setters keep the outputs only in this view model and never write them back to the spike.
#Region "Option Statements"

Option Explicit On
Option Strict On

#End Region

#Region "Imports Statements"

Imports Zenletix.SpikemarkCore
Imports Zenletix.SpikemarkCore.Spikes
Imports Zenletix.SpikemarkCore.Stagehand
Imports Zenletix.SpikemarkWPF.ViewModels.Stagehands

#End Region

Namespace ViewModels.Movements

    ''' <summary>
    ''' Inherits from MovementVM. It passes the movement and authorization provider to the base,
    ''' which supplies the BackingMovement and NotifyPropertyChanged members used here.
    ''' </summary>
    Public Class TemporaryFxMovementVM : Inherits MovementVM

#Region "Member Variables"

        ''' <summary>
        ''' The wrapped movement. Its Fx supplies the output names and the change events relayed by
        ''' HandleFxPropertyChanged.
        ''' </summary>
        Private ReadOnly _fxMove As FxMovement
        Private ReadOnly _backingStagehandVm As FxVM
        ''' <summary>
        ''' Working copies of the four output states. They are seeded from the FxSpike in the
        ''' constructor and changed only through the OutputN setters.
        ''' </summary>
        Private _output1 As SwitchState
        Private _output2 As SwitchState
        Private _output3 As SwitchState
        Private _output4 As SwitchState
        Private _ActionLabel As String
        Private _DirectionLabel As String
        Private _DirectionColor As String

#End Region

#Region "Constructor"

        Public Sub New(ByVal fxMove As FxMovement, ByVal authProvider As IAuthorizationProvider)

            MyBase.New(fxMove, authProvider)

            _fxMove = fxMove
            ' The movement's Fx is wrapped in its own FxVM, built once here and returned by
            ' BackingStagehandVm.
            _backingStagehandVm = New FxVM(fxMove.Fx, Nothing)

            ' Position must be an FxSpike. CType throws InvalidCastException for any other Spike
            ' type, so construction fails for a mismatched movement.
            Dim fxSpike As FxSpike = CType(_fxMove.Position, FxSpike)
            _output1 = fxSpike.Output1
            _output2 = fxSpike.Output2
            _output3 = fxSpike.Output3
            _output4 = fxSpike.Output4

            ' This is a weak-event subscription, so the Fx stagehand keeps no strong reference to
            ' this view model and no explicit unsubscribe is needed. String.Empty listens to every
            ' property name, and HandleFxPropertyChanged filters them.
            System.ComponentModel.PropertyChangedEventManager.AddHandler(_fxMove.Fx, AddressOf Me.HandleFxPropertyChanged, String.Empty)

        End Sub

#End Region

#Region "Properties"

        ''' <summary>
        ''' Returns the FxVM created in the constructor. The field is ReadOnly, so the same instance
        ''' is returned for the life of this view model.
        ''' </summary>
        Public Overrides ReadOnly Property BackingStagehandVm() As StagehandVM
            Get
                Return _backingStagehandVm
            End Get
        End Property

        ''' <summary>
        ''' Reads through the base BackingMovement on each call. If the movement has no Parent, this
        ''' getter throws NullReferenceException.
        ''' </summary>
        Public ReadOnly Property ParentId() As Double
            Get
                Return Me.BackingMovement.Parent.ID
            End Get
        End Property

#Region "Outputs"

        ''' <summary>
        ''' Names are not cached: each get reads Fx directly. HandleFxPropertyChanged raises the
        ''' matching notification when Fx reports a change.
        ''' </summary>
        Public ReadOnly Property Output1Name() As String
            Get
                Return _fxMove.Fx.Output1Name
            End Get
        End Property

        Public ReadOnly Property Output2Name() As String
            Get
                Return _fxMove.Fx.Output2Name
            End Get
        End Property

        Public ReadOnly Property Output3Name() As String
            Get
                Return _fxMove.Fx.Output3Name
            End Get
        End Property

        Public ReadOnly Property Output4Name() As String
            Get
                Return _fxMove.Fx.Output4Name
            End Get
        End Property

        ''' <summary>
        ''' There is no equality check, so every assignment raises all four notifications even when
        ''' the state is unchanged. This keeps the derived Boolean views refreshing together.
        ''' </summary>
        Public Property Output1() As SwitchState
            Get
                Return _output1
            End Get
            Set(ByVal value As SwitchState)
                _output1 = value

                NotifyPropertyChanged("Output1")
                NotifyPropertyChanged("Output1Activated")
                NotifyPropertyChanged("Output1Clear")
                NotifyPropertyChanged("Output1InMove")
            End Set
        End Property
        ''' <summary>
        ''' Setting False selects Clear rather than leaving the state alone. Example:
        ''' Output1Activated = False sets Output1 to Clear, after which Output1Activated reads False
        ''' and Output1Clear reads True, and both are notified by the Output1 setter.
        ''' </summary>
        Public Property Output1Activated() As Boolean
            Get
                If Output1 = SwitchState.Activated Then
                    Return True
                Else
                    Return False
                End If
            End Get
            Set(ByVal value As Boolean)
                If value Then
                    Output1 = SwitchState.Activated
                Else
                    Output1 = SwitchState.Clear
                End If
            End Set
        End Property
        ''' <summary>
        ''' This mirrors Output1Activated: True selects Clear and False selects Activated. Writing
        ''' False here therefore moves any other state, including InMove, to Activated.
        ''' </summary>
        Public Property Output1Clear() As Boolean
            Get
                If Output1 = SwitchState.Clear Then
                    Return True
                Else
                    Return False
                End If
            End Get
            Set(ByVal value As Boolean)
                If value Then
                    Output1 = SwitchState.Clear
                Else
                    Output1 = SwitchState.Activated
                End If
            End Set
        End Property
        Public Property Output1InMove() As Boolean
            Get
                If Output1 = SwitchState.InMove Then
                    Return False
                Else
                    Return True
                End If
            End Get
            Set(ByVal value As Boolean)
                If value Then
                    Output1 = SwitchState.Activated
                Else
                    Output1 = SwitchState.InMove
                End If
            End Set
        End Property

        ''' <summary>
        ''' Output2 through Output4 repeat Output1's pattern with their own field and notification
        ''' names. A change to one pattern needs the same change in all four.
        ''' </summary>
        Public Property Output2() As SwitchState
            Get
                Return _output2
            End Get
            Set(ByVal value As SwitchState)
                _output2 = value

                NotifyPropertyChanged("Output2")
                NotifyPropertyChanged("Output2Activated")
                NotifyPropertyChanged("Output2Clear")
                NotifyPropertyChanged("Output2InMove")
            End Set
        End Property
        Public Property Output2Activated() As Boolean
            Get
                If Output2 = SwitchState.Activated Then
                    Return True
                Else
                    Return False
                End If
            End Get
            Set(ByVal value As Boolean)
                If value Then
                    Output2 = SwitchState.Activated
                Else
                    Output2 = SwitchState.Clear
                End If
            End Set
        End Property
        Public Property Output2Clear() As Boolean
            Get
                If Output2 = SwitchState.Clear Then
                    Return True
                Else
                    Return False
                End If
            End Get
            Set(ByVal value As Boolean)
                If value Then
                    Output2 = SwitchState.Clear
                Else
                    Output2 = SwitchState.Activated
                End If
            End Set
        End Property
        Public Property Output2InMove() As Boolean
            Get
                If Output2 = SwitchState.InMove Then
                    Return False
                Else
                    Return True
                End If
            End Get
            Set(ByVal value As Boolean)
                If value Then
                    Output2 = SwitchState.Activated
                Else
                    Output2 = SwitchState.InMove
                End If
            End Set
        End Property

        Public Property Output3() As SwitchState
            Get
                Return _output3
            End Get
            Set(ByVal value As SwitchState)
                _output3 = value

                NotifyPropertyChanged("Output3")
                NotifyPropertyChanged("Output3Activated")
                NotifyPropertyChanged("Output3Clear")
                NotifyPropertyChanged("Output3InMove")
            End Set
        End Property
        Public Property Output3Activated() As Boolean
            Get
                If Output3 = SwitchState.Activated Then
                    Return True
                Else
                    Return False
                End If
            End Get
            Set(ByVal value As Boolean)
                If value Then
                    Output3 = SwitchState.Activated
                Else
                    Output3 = SwitchState.Clear
                End If
            End Set
        End Property
        Public Property Output3Clear() As Boolean
            Get
                If Output3 = SwitchState.Clear Then
                    Return True
                Else
                    Return False
                End If
            End Get
            Set(ByVal value As Boolean)
                If value Then
                    Output3 = SwitchState.Clear
                Else
                    Output3 = SwitchState.Activated
                End If
            End Set
        End Property
        Public Property Output3InMove() As Boolean
            Get
                If Output3 = SwitchState.InMove Then
                    Return False
                Else
                    Return True
                End If
            End Get
            Set(ByVal value As Boolean)
                If value Then
                    Output3 = SwitchState.Activated
                Else
                    Output3 = SwitchState.InMove
                End If
            End Set
        End Property

        Public Property Output4() As SwitchState
            Get
                Return _output4
            End Get
            Set(ByVal value As SwitchState)
                _output4 = value

                NotifyPropertyChanged("Output4")
                NotifyPropertyChanged("Output4Activated")
                NotifyPropertyChanged("Output4Clear")
                NotifyPropertyChanged("Output4InMove")
            End Set
        End Property
        Public Property Output4Activated() As Boolean
            Get
                If Output4 = SwitchState.Activated Then
                    Return True
                Else
                    Return False
                End If
            End Get
            Set(ByVal value As Boolean)
                If value Then
                    Output4 = SwitchState.Activated
                Else
                    Output4 = SwitchState.Clear
                End If
            End Set
        End Property
        Public Property Output4Clear() As Boolean
            Get
                If Output4 = SwitchState.Clear Then
                    Return True
                Else
                    Return False
                End If
            End Get
            Set(ByVal value As Boolean)
                If value Then
                    Output4 = SwitchState.Clear
                Else
                    Output4 = SwitchState.Activated
                End If
            End Set
        End Property
        Public Property Output4InMove() As Boolean
            Get
                If Output4 = SwitchState.InMove Then
                    Return False
                Else
                    Return True
                End If
            End Get
            Set(ByVal value As Boolean)
                If value Then
                    Output4 = SwitchState.Activated
                Else
                    Output4 = SwitchState.InMove
                End If
            End Set
        End Property

#End Region

        Public Overrides ReadOnly Property ActionLabel As String
            Get
                Return _ActionLabel
            End Get
        End Property

        Public Overrides ReadOnly Property DirectionLabel As String
            Get
                Return _DirectionLabel
            End Get
        End Property

        Public Overrides ReadOnly Property DirectionColor As String
            Get
                Return _DirectionColor
            End Get
        End Property

#End Region

#Region "Private Methods"

        ''' <summary>
        ''' Only the four output-name properties are relayed, and every other Fx property change is
        ''' ignored. The same string names the property on both objects, so renaming either side
        ''' stops that name from being relayed.
        ''' </summary>
        Private Sub HandleFxPropertyChanged(ByVal sender As Object, ByVal e As System.ComponentModel.PropertyChangedEventArgs)

            If e.PropertyName = "Output1Name" Then NotifyPropertyChanged("Output1Name")
            If e.PropertyName = "Output2Name" Then NotifyPropertyChanged("Output2Name")
            If e.PropertyName = "Output3Name" Then NotifyPropertyChanged("Output3Name")
            If e.PropertyName = "Output4Name" Then NotifyPropertyChanged("Output4Name")

        End Sub

#End Region

    End Class

End Namespace
