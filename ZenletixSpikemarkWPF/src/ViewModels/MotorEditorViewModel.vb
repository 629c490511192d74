' Shows the property editor panel that fits whichever stagehand is selected. Six dependencies are
' injected through properties, and each setter calls BuildControls. BuildControls does nothing
' until all six are set; then it builds one panel per stagehand kind and calls ChangeContent.
' ChangeContent also runs whenever the selection manager reports a new SelectedStagehand, and it
' binds the selected stagehand as the chosen panel's DataContext. BuildControls does not check
' SelectionManager, so it has to be assigned before the last dependency, as CopyFrom does.
Imports System.Windows.Controls
Imports Zenletix.SpikemarkCore.Auth
Imports Zenletix.SpikemarkCore

Imports Zenletix.SpikemarkWPF.Commands.GroupChildrenCommands
Imports Zenletix.SpikemarkWPF.Commands.StagehandCommands
Imports Zenletix.SpikemarkWPF.ViewModels
Imports Zenletix.SpikemarkWPF.ViewModels.Stagehands
Imports System.ComponentModel
Imports Zenletix.SpikemarkWPF.ViewModels.ManualJog

Namespace ViewModels
    Public Class MotorEditorViewModel
        Inherits BaseViewModel

        ''' <summary>
        ''' Fallback panel for no selection or an unrecognised stagehand type; it is created in the
        ''' constructor and never rebuilt.
        ''' </summary>
        Private _emptyControl As EmptyProperties

        Private _oscControl As OscProperties

        Private _udpControl As UdpProperties

        Private _modbusControl As ModbusProperties

        Private _motorControl As MotorProperties

        Private _fxControl As FxProperties

        Private _motorGroupControl As MotorGroupProperties

        ''' <summary>
        ''' The panel the view displays; it starts as the empty panel, so ChangeContent always has a
        ''' control whose DataContext it can clear.
        ''' </summary>
        Private _currentStagehandPropertyControl As Control
        Public Property CurrentStagehandPropertyControl() As Control
            Get
                Return _currentStagehandPropertyControl
            End Get
            Set(value As Control)
                If _currentStagehandPropertyControl IsNot value Then
                    _currentStagehandPropertyControl = value

                    NotifyPropertyChanged("CurrentStagehandPropertyControl")
                End If
            End Set
        End Property

        Private _selectionManager As StagehandSelectionManager
        Public Property SelectionManager() As StagehandSelectionManager
            Get

                Return _selectionManager

            End Get
            Set(ByVal value As StagehandSelectionManager)
                ' Unhooks the old manager before hooking the new one, so a replaced manager no
                ' longer drives ChangeContent and the handler is not attached twice to the same
                ' manager.
                If value IsNot _selectionManager Then

                    If _selectionManager IsNot Nothing Then
                        RemoveHandler _selectionManager.PropertyChanged, AddressOf HandelSelectionManagerPropertyChanged
                    End If
                    _selectionManager = value
                    AddHandler _selectionManager.PropertyChanged, AddressOf HandelSelectionManagerPropertyChanged
                    NotifyPropertyChanged("SelectionManager")
                End If
            End Set
        End Property

        Private _authProvider As IAuthorizationProvider
        Public Property AuthProvider() As IAuthorizationProvider
            Get
                Return _authProvider
            End Get
            Set(ByVal value As IAuthorizationProvider)
                If _authProvider IsNot value Then
                    _authProvider = value
                    NotifyPropertyChanged("AuthProvider")
                    ' Every dependency setter ends with BuildControls, so whichever dependency is
                    ' assigned last triggers the first build; any later change rebuilds every
                    ' panel.
                    BuildControls()
                End If
            End Set
        End Property

        Private _stagehandCommands As StagehandCommands
        Public Property StagehandCommands() As StagehandCommands
            Get
                Return _stagehandCommands
            End Get
            Set(value As StagehandCommands)
                If (value IsNot _stagehandCommands) Then
                    _stagehandCommands = value

                    NotifyPropertyChanged("StagehandCommands")
                    BuildControls()
                End If
            End Set
        End Property


        Private _groupChildrenCommands As GroupChildrenCommands
        Public Property GroupChildrenCommands() As GroupChildrenCommands
            Get
                Return _groupChildrenCommands
            End Get
            Set(value As GroupChildrenCommands)
                If (value IsNot _groupChildrenCommands) Then
                    _groupChildrenCommands = value

                    NotifyPropertyChanged("GroupChildrenCommands")
                    BuildControls()
                End If
            End Set
        End Property


        Private _stageProvider As IStageProvider
        Public Property StageProvider() As IStageProvider
            Get
                Return _stageProvider
            End Get
            Set(value As IStageProvider)
                If (_stageProvider IsNot value) Then
                    _stageProvider = value

                    NotifyPropertyChanged("StageProvider")
                    BuildControls()
                End If
            End Set
        End Property


        Private _stagehandProvider As IStagehandManager
        Public Property StagehandProvider() As IStagehandManager
            Get
                Return _stagehandProvider
            End Get
            Set(value As IStagehandManager)
                If (_stagehandProvider IsNot value) Then
                    _stagehandProvider = value

                    NotifyPropertyChanged("StagehandProvider")
                    BuildControls()
                End If
            End Set
        End Property

        Private _cueProvider As ICueManager
        Public Property CueProvider() As ICueManager
            Get
                Return _cueProvider
            End Get
            Set(value As ICueManager)
                If (_cueProvider IsNot value) Then
                    _cueProvider = value

                    NotifyPropertyChanged("CueProvider")
                    BuildControls()
                End If
            End Set
        End Property

        ''' <summary>
        ''' The empty panel is assigned here, so CurrentStagehandPropertyControl is not Nothing when
        ''' ChangeContent first runs.
        ''' </summary>
        Public Sub New()
            MyBase.New(False)

            _emptyControl = New EmptyProperties

            CurrentStagehandPropertyControl = _emptyControl

        End Sub


        ''' <summary>
        ''' Copies another instance's dependencies. SelectionManager goes first, so it is in place
        ''' when the final assignment completes the set and BuildControls reaches ChangeContent.
        ''' Each assignment that differs from the current value triggers a rebuild attempt.
        ''' </summary>
        Public Sub CopyFrom(oldVM As MotorEditorViewModel)
            SelectionManager = oldVM.SelectionManager
            AuthProvider = oldVM.AuthProvider
            StagehandCommands = oldVM.StagehandCommands
            GroupChildrenCommands = oldVM.GroupChildrenCommands
            StagehandProvider = oldVM.StagehandProvider
            CueProvider = oldVM.CueProvider
            StageProvider = oldVM.StageProvider
        End Sub

        Private Sub BuildControls()
            ' Returns early until all six dependencies exist; SelectionManager is not among them.
            If (AuthProvider Is Nothing OrElse StagehandCommands Is Nothing OrElse GroupChildrenCommands Is Nothing OrElse StagehandProvider Is Nothing OrElse CueProvider Is Nothing OrElse StageProvider Is Nothing) Then return 

            ' Every call creates new panel instances that replace any earlier ones, so panels
            ' bound before are dropped rather than reused.
            _oscControl = New OscProperties(AuthProvider)

            _udpControl = New UdpProperties(AuthProvider)

            _modbusControl = New ModbusProperties(AuthProvider, StagehandCommands)

            ' Wraps the stage that StageProvider holds at build time in a new StageViewModel for
            ' the motor panel.
            _motorControl = New MotorProperties(AuthProvider, StagehandCommands, New StageViewModel(StageProvider.Stage))

            _fxControl = New FxProperties(AuthProvider, StagehandCommands, StagehandProvider, CueProvider)

            _motorGroupControl = New MotorGroupProperties(AuthProvider, StagehandCommands, GroupChildrenCommands)

            ChangeContent()
        End Sub

        Private Sub HandelSelectionManagerPropertyChanged(sender As Object, e As PropertyChangedEventArgs)
            ' Only SelectedStagehand changes swap panels; other notifications from the manager are
            ' ignored.
            If e.PropertyName = "SelectedStagehand" Then ChangeContent()
        End Sub

        Private Sub ChangeContent()
            ' Detaches the outgoing panel from its stagehand before a panel is chosen, so a panel
            ' that is no longer shown stays unbound from the previous selection.
            CurrentStagehandPropertyControl.DataContext = Nothing
            ' For a Nothing selection every TypeOf test below is False, so the Else branch assigns
            ' the empty panel again.
            If SelectionManager.SelectedStagehand Is Nothing Then CurrentStagehandPropertyControl = _emptyControl
            ' The first matching TypeOf test wins, so a view model type that derives from one
            ' tested earlier gets the earlier type's panel.
            If TypeOf SelectionManager.SelectedStagehand Is OscMessengerVM Then

                ' DataContext is set before the panel is published, so the view receives the panel
                ' already bound.
                _oscControl.DataContext = SelectionManager.SelectedStagehand
                CurrentStagehandPropertyControl = _oscControl
            ElseIf TypeOf SelectionManager.SelectedStagehand Is UdpMessengerVM Then
                _udpControl.DataContext = SelectionManager.SelectedStagehand
                CurrentStagehandPropertyControl = _udpControl

            ElseIf TypeOf SelectionManager.SelectedStagehand Is ModbusEffectVM Then

                _modbusControl.DataContext = SelectionManager.SelectedStagehand
                CurrentStagehandPropertyControl = _modbusControl

            ElseIf TypeOf SelectionManager.SelectedStagehand Is MotorVM Then


                _motorControl.DataContext = SelectionManager.SelectedStagehand
                CurrentStagehandPropertyControl = _motorControl
            ElseIf TypeOf SelectionManager.SelectedStagehand Is FxVM Then

                _fxControl.DataContext = SelectionManager.SelectedStagehand
                CurrentStagehandPropertyControl = _fxControl

            ElseIf TypeOf SelectionManager.SelectedStagehand Is MotorGroupVM Then

                _motorGroupControl.DataContext = SelectionManager.SelectedStagehand
                CurrentStagehandPropertyControl = _motorGroupControl

            Else

                CurrentStagehandPropertyControl = _emptyControl

            End If
        End Sub

    End Class
End Namespace
