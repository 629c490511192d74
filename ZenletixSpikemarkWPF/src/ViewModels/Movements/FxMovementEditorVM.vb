' Edits the four output switch states stored on an Fx movement's FxSpike position. The constructor
' copies the spike's states into private fields, and the bindable properties change only those
' copies. SaveChanges writes the copies back to the spike, and CancelChanges reloads them from it.
' Each output is shown as a SwitchState plus three Boolean views for the editor control, and each
' view is derived from that one field. Output names come from an FxVM built around the movement's
' Fx, and name-change events from the spike are passed on under the same names.
Imports Zenletix.SpikemarkCore
Imports Zenletix.SpikemarkCore.Movements
Imports Zenletix.SpikemarkCore.Spikes
Imports Zenletix.SpikemarkCore.Stagehand
Imports Zenletix.SpikemarkWPF.ViewModels.Stagehands
Imports System.ComponentModel
Imports System.Windows.Controls

Namespace ViewModels.Movements

    Public Class FxMovementEditorVM
        Inherits MovementEditorVM


#Region "Private fields"
        ''' <summary>
        ''' The movement being edited; its Position is cast to FxSpike in the constructor,
        ''' SaveChanges and CancelChanges, so any other position type throws InvalidCastException
        ''' there.
        ''' </summary>
        Private ReadOnly _backingFxMovement As FxMovement
        Private ReadOnly _backingStagehandVm As FxVM ' wraps Me.BackingMovement.Fx

        ' Values for properties with a 'ced' getters/setters
        Private _output1 As SwitchState
        ''' <summary>
        ''' Like _output1, these hold pending values that can differ from the spike until
        ''' SaveChanges copies them over or CancelChanges overwrites them.
        ''' </summary>
        Private _output2 As SwitchState
        Private _output3 As SwitchState
        Private _output4 As SwitchState
#End Region

#Region "Constructor"
        ''' <summary>
        ''' Passes Nothing to the base and sets none of the backing fields, so members that read
        ''' BackingMovement or BackingFxVm have nothing to work with on an instance made this way.
        ''' </summary>
        Public Sub New()
            MyBase.New(Nothing)
        End Sub

        ''' <summary>
        ''' Constructor
        ''' </summary>
        ''' <param name="fxMovementVM"></param>
        ''' <remarks></remarks>
        Public Sub New(fxMovementVM As FxMovementVM)
            ' The base is built first from the same view model; the Fx movement is then taken from
            ' it, so every later step depends on fxMovementVM not being Nothing.
            MyBase.New(fxMovementVM)
            _backingFxMovement = fxMovementVM.BackingFxMovement
            _backingStagehandVm = New FxVM(_backingFxMovement.Fx, Nothing)
            ' Fails with InvalidCastException if the movement's position is not an FxSpike.
            Dim spike = DirectCast(_backingFxMovement.Position, FxSpike)
            ' Takes a snapshot of the spike's current states; later edits go to these fields, not
            ' to the spike.
            _output1 = spike.Output1
            _output2 = spike.Output2
            _output3 = spike.Output3
            _output4 = spike.Output4
            ' Listens on the spike so that output name changes reach bindings on this editor; see
            ' HandleFxPropertyChanged.
            AddHandler spike.PropertyChanged, AddressOf HandleFxPropertyChanged
        End Sub

#End Region

#Region "properties"
        Public ReadOnly Property BackingFxVm As FxVM
            Get
                Return _backingStagehandVm
            End Get
        End Property
        Public ReadOnly Property BackingMovement As FxMovement
            Get
                Return _backingFxMovement
            End Get
        End Property

        ''' <summary>
        ''' Returns the same FxVM as BackingFxVm, so base-class code sees the Fx wrapper as a
        ''' general StagehandVM.
        ''' </summary>
        Public Overrides ReadOnly Property BackingStagehandVm As StagehandVM
            Get
                Return _backingStagehandVm
            End Get
        End Property

        ''' <summary>
        ''' The four name getters store nothing and read from the FxVM each time, so the editor must
        ''' raise PropertyChanged itself for bindings to refresh.
        ''' </summary>
        Public ReadOnly Property Output1Name As String
            Get
                Return Me.BackingFxVm.Output1Name
            End Get
        End Property

        Public ReadOnly Property Output2Name As String
            Get
                Return Me.BackingFxVm.Output2Name
            End Get
        End Property

        Public ReadOnly Property Output3Name As String
            Get
                Return Me.BackingFxVm.Output3Name
            End Get
        End Property

        Public ReadOnly Property Output4Name As String
            Get
                Return Me.BackingFxVm.Output4Name
            End Get
        End Property

        ' Here follow the 'ced' getters/setters.
        Public Property Output1() As SwitchState
            Get
                Return _output1
            End Get
            Set(value As SwitchState)
                ' There is no equality check, so every assignment raises all four notifications.
                ' The three Boolean views are computed from this field, and without their
                ' notifications the bound controls would show stale values.
                _output1 = value
                NotifyPropertyChanged("Output1")
                NotifyPropertyChanged("Output1Activated")
                NotifyPropertyChanged("Output1Clear")
                NotifyPropertyChanged("Output1InMove")
            End Set
        End Property

        ''' <summary>
        ''' Reads True only for Activated. Assigning False stores Clear, never Unknown, so clearing
        ''' this box leaves the output in a definite state.
        ''' </summary>
        Public Property Output1Activated() As Boolean
            Get
                Return If(Me.Output1 = SwitchState.Activated, True, False)
            End Get
            Set(value As Boolean)
                If value Then
                    Me.Output1 = SwitchState.Activated
                Else
                    Me.Output1 = SwitchState.Clear
                End If
            End Set
        End Property

        ''' <summary>
        ''' The mirror of Output1Activated: it reads True only for Clear, and assigning False stores
        ''' Activated.
        ''' </summary>
        Public Property Output1Clear() As Boolean
            Get
                Return If(Me.Output1 = SwitchState.Clear, True, False)
            End Get
            Set(value As Boolean)
                If value Then
                    Me.Output1 = SwitchState.Clear
                Else
                    Me.Output1 = SwitchState.Activated
                End If
            End Set
        End Property

        ''' <summary>
        ''' Reads True for any state other than Unknown, so both Activated and Clear give True.
        ''' Assigning True always stores Activated, even if the state was Clear, and assigning False
        ''' stores Unknown. For example, with Output1 = Clear, InMove reads True, and writing True
        ''' to it changes Output1 to Activated.
        ''' </summary>
        Public Property Output1InMove() As Boolean
            Get
                Return If(Me.Output1 = SwitchState.Unknown, False, True)
            End Get
            Set(value As Boolean)
                If value Then
                    Me.Output1 = SwitchState.Activated
                Else
                    Me.Output1 = SwitchState.Unknown
                End If
            End Set
        End Property

        ''' <summary>
        ''' Output2 and its three views follow exactly the same mappings and notifications as
        ''' Output1.
        ''' </summary>
        Public Property Output2() As SwitchState
            Get
                Return _output2
            End Get
            Set(value As SwitchState)
                _output2 = value
                NotifyPropertyChanged("Output2")
                NotifyPropertyChanged("Output2Activated")
                NotifyPropertyChanged("Output2Clear")
                NotifyPropertyChanged("Output2InMove")
            End Set
        End Property

        Public Property Output2Activated() As Boolean
            Get
                Return If(Me.Output2 = SwitchState.Activated, True, False)
            End Get
            Set(value As Boolean)
                If value Then
                    Me.Output2 = SwitchState.Activated
                Else
                    Me.Output2 = SwitchState.Clear
                End If
            End Set
        End Property

        Public Property Output2Clear() As Boolean
            Get
                Return If(Me.Output2 = SwitchState.Clear, True, False)
            End Get
            Set(value As Boolean)
                If value Then
                    Me.Output2 = SwitchState.Clear
                Else
                    Me.Output2 = SwitchState.Activated
                End If
            End Set
        End Property

        Public Property Output2InMove() As Boolean
            Get
                Return If(Me.Output2 = SwitchState.Unknown, False, True)
            End Get
            Set(value As Boolean)
                If value Then
                    Me.Output2 = SwitchState.Activated
                Else
                    Me.Output2 = SwitchState.Unknown
                End If
            End Set
        End Property

        ''' <summary>
        ''' Output3 and its three views follow the same mappings and notifications as Output1.
        ''' </summary>
        Public Property Output3() As SwitchState
            Get
                Return _output3
            End Get
            Set(value As SwitchState)
                _output3 = value
                NotifyPropertyChanged("Output3")
                NotifyPropertyChanged("Output3Activated")
                NotifyPropertyChanged("Output3Clear")
                NotifyPropertyChanged("Output3InMove")
            End Set
        End Property

        Public Property Output3Activated() As Boolean
            Get
                Return If(Me.Output3 = SwitchState.Activated, True, False)
            End Get
            Set(value As Boolean)
                If value Then
                    Me.Output3 = SwitchState.Activated
                Else
                    Me.Output3 = SwitchState.Clear
                End If
            End Set
        End Property

        Public Property Output3Clear() As Boolean
            Get
                Return If(Me.Output3 = SwitchState.Clear, True, False)
            End Get
            Set(value As Boolean)
                If value Then
                    Me.Output3 = SwitchState.Clear
                Else
                    Me.Output3 = SwitchState.Activated
                End If
            End Set
        End Property

        Public Property Output3InMove() As Boolean
            Get
                Return If(Me.Output3 = SwitchState.Unknown, False, True)
            End Get
            Set(value As Boolean)
                If value Then
                    Me.Output3 = SwitchState.Activated
                Else
                    Me.Output3 = SwitchState.Unknown
                End If
            End Set
        End Property

        ''' <summary>
        ''' Output4 and its three views follow the same mappings and notifications as Output1.
        ''' </summary>
        Public Property Output4() As SwitchState
            Get
                Return _output4
            End Get
            Set(value As SwitchState)
                _output4 = value
                NotifyPropertyChanged("Output4")
                NotifyPropertyChanged("Output4Activated")
                NotifyPropertyChanged("Output4Clear")
                NotifyPropertyChanged("Output4InMove")
            End Set
        End Property

        Public Property Output4Activated() As Boolean
            Get
                Return If(Me.Output4 = SwitchState.Activated, True, False)
            End Get
            Set(value As Boolean)
                If value Then
                    Me.Output4 = SwitchState.Activated
                Else
                    Me.Output4 = SwitchState.Clear
                End If
            End Set
        End Property

        Public Property Output4Clear() As Boolean
            Get
                Return If(Me.Output4 = SwitchState.Clear, True, False)
            End Get
            Set(value As Boolean)
                If value Then
                    Me.Output4 = SwitchState.Clear
                Else
                    Me.Output4 = SwitchState.Activated
                End If
            End Set
        End Property

        Public Property Output4InMove() As Boolean
            Get
                Return If(Me.Output4 = SwitchState.Unknown, False, True)
            End Get
            Set(value As Boolean)
                If value Then
                    Me.Output4 = SwitchState.Activated
                Else
                    Me.Output4 = SwitchState.Unknown
                End If
            End Set
        End Property

        Public Overrides Sub SaveChanges()
            ' The base saves its own state first, and only then are the pending outputs copied
            ' onto the spike.
            MyBase.SaveChanges()


            ' The spike is fetched again here rather than kept in a field, so the copy goes to
            ' whatever position the movement holds now.
            Dim spike As FxSpike = DirectCast(Me.BackingMovement.Position, FxSpike)
            spike.Output1 = Me.Output1
            spike.Output2 = Me.Output2
            spike.Output3 = Me.Output3
            spike.Output4 = Me.Output4
        End Sub

        Public Overrides Sub CancelChanges()
            ' The base state is restored first, and then each output is reloaded from the spike.
            MyBase.CancelChanges()

            Dim spike As FxSpike = DirectCast(Me.BackingMovement.Position, FxSpike)
            ' Assigning through the properties rather than the fields makes all the Boolean views
            ' raise PropertyChanged as well, so the editor shows the restored states.
            Me.Output1 = spike.Output1
            Me.Output2 = spike.Output2
            Me.Output3 = spike.Output3
            Me.Output4 = spike.Output4
        End Sub

        Public Overrides Function GetEditorControl() As ContentControl
            ' Each call builds a fresh control bound to this view model; all values come from this
            ' instance, so separate controls show the same state.
            Return New FxMovementEditorControl() With {.DataContext = Me}
        End Function

        Private Sub HandleFxPropertyChanged(sender As Object, e As PropertyChangedEventArgs)

            ' Only the four output name properties are passed on; any other property change on the
            ' spike is ignored here.
            If e.PropertyName = "Output1Name" Then
                Me.NotifyPropertyChanged("Output1Name")
            ElseIf e.PropertyName = "Output2Name" Then
                Me.NotifyPropertyChanged("Output2Name")
            ElseIf e.PropertyName = "Output3Name" Then
                Me.NotifyPropertyChanged("Output3Name")
            ElseIf e.PropertyName = "Output4Name" Then
                Me.NotifyPropertyChanged("Output4Name")
            End If

        End Sub

#End Region

#Region "Title Bar"
        Public Overrides ReadOnly Property WindowTitle As String
            Get
                Return _WindowTitle
            End Get
        End Property
        ''' <summary>
        ''' A fixed title; nothing in this class changes it.
        ''' </summary>
        Private _WindowTitle As String = "Fx Movement Editor"
#End Region

    End Class
End Namespace
