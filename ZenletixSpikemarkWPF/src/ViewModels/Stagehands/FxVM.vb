Imports Zenletix.SpikemarkCore

Namespace ViewModels.Stagehands
''' <summary>
''' Viewmodel over a single Fx. All state, switch colours and channel names are read live from the
''' backing Fx rather than cached here.
''' </summary>
Public Class FxVM
    Inherits StagehandVM

    ''' <summary>
    ''' Colours are #AARRGGBB strings, so the view can bind them directly without a brush
    ''' conversion.
    ''' </summary>
    Const SWITCH_ACTIVATED_COLOR As String = "#FF228B22"
    Const SWITCH_CLEAR_COLOR As String = "#FFDC143C"
    Const SWITCH_UNKNOWN_COLOR As String = "#FFA9A9A9"

    ''' <summary>
    ''' The Fx that is backing this Viewmodel
    ''' </summary>
    ''' <remarks></remarks>
    Private ReadOnly _backingFx As Fx

    ''' <summary>
    ''' Creates a new viewmodel for the given stagehand
    ''' </summary>
    ''' <param name="fx">An Fx for which to create the viewmodel</param>
    ''' <remarks></remarks>
    Public Sub New(fx As Fx)
        ' Nothing is passed for the tags delegate when no related tags are supplied.
        Me.New(fx, Nothing)
    End Sub

    ''' <summary>
    ''' Creates a new viewmodel for the given stagehand
    ''' </summary>
    ''' <param name="fx">An Fx for which to create the viewmodel</param>
    ''' <param name="myTagsDelegate">A delegate function used to return a list of related Tag objects for this VM</param>
    ''' <remarks></remarks>
    Public Sub New(fx As Fx, myTagsDelegate As MyTagsDelegate)
        MyBase.New(fx, myTagsDelegate)

        ' The Fx holds a reference to this viewmodel through the handler below, and no handler is
        ' removed in this class.
        _backingFx = fx

        ' Intercept any property changed events from the backing fx
        AddHandler _backingFx.PropertyChanged, AddressOf HandleBackingFxPropertyChanged
    End Sub

    ''' <summary>
    ''' Retrieves a reference to the Fx object backing this viewmodel (So that it can be referenced without cast if desired)
    ''' </summary>
    ''' <value>A reference to the backing Fx</value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property BackingFx As Fx
        Get
            Return _backingFx
        End Get
    End Property

    ''' <summary>
    ''' Describes the current state of the stagehand in practical terms of success or failure
    ''' </summary>
    ''' <value>A string description identifying the current state of the stagehand</value>
    ''' <returns>A string object that can be displayed to the user</returns>
    ''' <remarks></remarks>
    Public Overrides ReadOnly Property StagehandStateDescription As String
        Get
            ' The description is read live from the current state object, so it changes whenever
            ' FxState is replaced.
            Return BackingFx.FxState.StateName
        End Get
    End Property

    ''' <summary>
    ''' Returns a Brush that defines the visual state of the current stagehand object
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides ReadOnly Property StagehandStateBrush As System.Windows.Media.Brush
        Get
            ' The state's runtime type selects the brush.
            Return Zenletix.SpikemarkWPF.Resources.StagehandBrushes.FxStateIcons(BackingFx.FxState.GetType())
        End Get
    End Property

    ''' <summary>
    ''' Returns the style that identifies the icon to use based on the current state of the stagehand
    ''' </summary>
    ''' <value>A style specifying which icon to use based on the stagehand state</value>
    ''' <returns>A style defining the icon for the stagehand's state</returns>
    ''' <remarks></remarks>
    Public Overrides ReadOnly Property StagehandStateIconStyle As System.Windows.Style
        Get
            ' FindResource throws when the key is missing. TryCast gives Nothing when the resource
            ' is not a Style.
            Return TryCast(System.Windows.Application.Current.FindResource("FxStagehandStatusIconStyle"), System.Windows.Style)
        End Get
    End Property

    ''' <summary>
    ''' Returns a SolidColorBrush reference used to define the state of the stagehand in terms of its motion color
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides ReadOnly Property StateBorderColor As System.Windows.Media.SolidColorBrush
        Get
            ' Checks run in order and the first matching state type wins. Any state type not
            ' listed falls through to the disarmed brush.
            If TypeOf BackingFx.FxState Is FxStates.Complete Then Return MotionColors.FinishedBackgroundBrush
            If TypeOf BackingFx.FxState Is FxStates.Disconnected Then Return MotionColors.UnknownBackgroundBrush
            ' EStopped, Faulted and SoftStopping share the aborted brush.
            If TypeOf BackingFx.FxState Is FxStates.EStopped Or TypeOf BackingFx.FxState Is FxStates.Faulted Or TypeOf BackingFx.FxState Is FxStates.SoftStopping Then Return MotionColors.AbortedBackgroundBrush
            If TypeOf BackingFx.FxState Is FxStates.Idle Then Return MotionColors.DisarmedBackgroundBrush
            If TypeOf BackingFx.FxState Is FxStates.ManualOutput Then Return MotionColors.ActiveLightBackgroundBrush
            If TypeOf BackingFx.FxState Is FxStates.Running Then Return MotionColors.ActiveBackgroundBrush
            If TypeOf BackingFx.FxState Is FxStates.MovementLoaded Then Return MotionColors.ArmedBackgroundBrush
            If TypeOf BackingFx.FxState Is FxStates.Inactive Then Return MotionColors.SleepBackgroundBrush

            Return MotionColors.DisarmedBackgroundBrush 'Default state
        End Get
    End Property

#Region "Switch Status Properties"

    ''' <summary>
    ''' Switch colours are recomputed from the backing Fx on every read. The view learns of changes
    ''' only through HandleBackingFxPropertyChanged.
    ''' </summary>
    Public ReadOnly Property Input1StatusColor As String
        Get
            Return SwitchStateToColor(BackingFx.Input1State)
        End Get
    End Property

    Public ReadOnly Property Input2StatusColor As String
        Get
            Return SwitchStateToColor(BackingFx.Input2State)
        End Get
    End Property

    Public ReadOnly Property Input3StatusColor As String
        Get
            Return SwitchStateToColor(BackingFx.Input3State)
        End Get
    End Property

    Public ReadOnly Property Input4StatusColor As String
        Get
            Return SwitchStateToColor(BackingFx.Input4State)
        End Get
    End Property

    Public ReadOnly Property Output1StatusColor As String
        Get
            Return SwitchStateToColor(BackingFx.Output1State)
        End Get
    End Property

    Public ReadOnly Property Output2StatusColor As String
        Get
            Return SwitchStateToColor(BackingFx.Output2State)
        End Get
    End Property

    Public ReadOnly Property Output3StatusColor As String
        Get
            Return SwitchStateToColor(BackingFx.Output3State)
        End Get
    End Property

    Public ReadOnly Property Output4StatusColor As String
        Get
            Return SwitchStateToColor(BackingFx.Output4State)
        End Get
    End Property

    ''' <summary>
    ''' Only the setter carries the authorization aspect, with one permission name per channel, so
    ''' reading a name is never checked. Edits are written straight to the backing Fx.
    ''' </summary>
    Public Property Input1Name() As String
        <Zenletix.SpikemarkCore.Auth.Aspects.AuthorizationAspect(PermissionName:="Fx Input 1 Name")>
        Set(value As String)
            BackingFx.Input1Name = value
        End Set
        Get
            Return BackingFx.Input1Name
        End Get
    End Property

    Public Property Input2Name() As String
        <Zenletix.SpikemarkCore.Auth.Aspects.AuthorizationAspect(PermissionName:="Fx Input 2 Name")>
        Set(value As String)
            BackingFx.Input2Name = value
        End Set
        Get
            Return BackingFx.Input2Name
        End Get
    End Property

    Public Property Input3Name() As String
        <Zenletix.SpikemarkCore.Auth.Aspects.AuthorizationAspect(PermissionName:="Fx Input 3 Name")>
        Set(value As String)
            BackingFx.Input3Name = value
        End Set
        Get
            Return BackingFx.Input3Name
        End Get
    End Property

    Public Property Input4Name() As String
        <Zenletix.SpikemarkCore.Auth.Aspects.AuthorizationAspect(PermissionName:="Fx Input 4 Name")>
        Set(value As String)
            BackingFx.Input4Name = value
        End Set
        Get
            Return BackingFx.Input4Name
        End Get
    End Property

    Public Property Output1Name() As String
        <Zenletix.SpikemarkCore.Auth.Aspects.AuthorizationAspect(PermissionName:="Fx Output 1 Name")>
        Set(value As String)
            BackingFx.Output1Name = value
        End Set
        Get
            Return BackingFx.Output1Name
        End Get
    End Property

    Public Property Output2Name() As String
        <Zenletix.SpikemarkCore.Auth.Aspects.AuthorizationAspect(PermissionName:="Fx Output 2 Name")>
        Set(value As String)
            BackingFx.Output2Name = value
        End Set
        Get
            Return BackingFx.Output2Name
        End Get
    End Property

    Public Property Output3Name() As String
        <Zenletix.SpikemarkCore.Auth.Aspects.AuthorizationAspect(PermissionName:="Fx Output 3 Name")>
        Set(value As String)
            BackingFx.Output3Name = value
        End Set
        Get
            Return BackingFx.Output3Name
        End Get
    End Property

    Public Property Output4Name() As String
        <Zenletix.SpikemarkCore.Auth.Aspects.AuthorizationAspect(PermissionName:="Fx Output 4 Name")>
        Set(value As String)
            BackingFx.Output4Name = value
        End Set
        Get
            Return BackingFx.Output4Name
        End Get
    End Property

#End Region


    ''' <summary>
    ''' Adds this stagehand as a movement to the given step
    ''' </summary>
    ''' <param name="sequenceStepVM">The SequenceStepVM for which to add this stagehand as a movement</param>
    ''' <returns>This stagehand viewmodel</returns>
    ''' <remarks></remarks>
    Public Overrides Function AddToSequenceStep(sequenceStepVM As SequenceStepVM) As IAddableToSequenceStep
        ' Me is returned so the caller gets this viewmodel back as the added item.
        sequenceStepVM.BackingSequenceStep.AddNewFxMovement(BackingFx)
        Return Me
    End Function

    ''' <summary>
    ''' Maps a given switch state to a color value to represent the state of the switch
    ''' </summary>
    ''' <param name="switchState">The state of the switch</param>
    ''' <returns>A string color to use for the given switch state</returns>
    ''' <remarks></remarks>
    Protected Overrides Function SwitchStateToColor(switchState As Stagehand.SwitchState) As String
        ' Any switch state other than Activated or Clear, including values added to the enum
        ' later, gets the unknown colour.
        If switchState = Stagehand.SwitchState.Activated Then
            Return SWITCH_ACTIVATED_COLOR
        ElseIf switchState = Stagehand.SwitchState.Clear Then
            Return SWITCH_CLEAR_COLOR
        End If

        Return SWITCH_UNKNOWN_COLOR

    End Function

    ''' <summary>
    ''' Backing Fx property names are matched as string literals, so renaming a property on either
    ''' side silently stops the matching view refresh.
    ''' </summary>
    Private Sub HandleBackingFxPropertyChanged(sender As Object, e As System.ComponentModel.PropertyChangedEventArgs)
        ' One FxState change affects three derived properties: the icon style, the description and
        ' the border colour.
        If e.PropertyName = "FxState" Then
            NotifyPropertyChanged("StagehandStateIconStyle")
        End If

        If e.PropertyName = "FxState" Then
            NotifyPropertyChanged("StagehandStateDescription")
        End If

        If e.PropertyName = "FxState" Then
            NotifyPropertyChanged("StateBorderColor")
        End If

        If e.PropertyName = "Input1State" Then
            NotifyPropertyChanged("Input1StatusColor")
        End If

        If e.PropertyName = "Input2State" Then
            NotifyPropertyChanged("Input2StatusColor")
        End If

        If e.PropertyName = "Input3State" Then
            NotifyPropertyChanged("Input3StatusColor")
        End If

        If e.PropertyName = "Input4State" Then
            NotifyPropertyChanged("Input4StatusColor")
        End If

        If e.PropertyName = "Output1State" Then
            NotifyPropertyChanged("Output1StatusColor")
        End If

        If e.PropertyName = "Output2State" Then
            NotifyPropertyChanged("Output2StatusColor")
        End If

        If e.PropertyName = "Output3State" Then
            NotifyPropertyChanged("Output3StatusColor")
        End If

        If e.PropertyName = "Output4State" Then
            NotifyPropertyChanged("Output4StatusColor")
        End If

        ' Name properties keep the same name as on the backing Fx, so the event is forwarded
        ' unchanged.
        If e.PropertyName = "Input1Name" Then
            NotifyPropertyChanged("Input1Name")
        End If

        If e.PropertyName = "Input2Name" Then
            NotifyPropertyChanged("Input2Name")
        End If

        If e.PropertyName = "Input3Name" Then
            NotifyPropertyChanged("Input3Name")
        End If

        If e.PropertyName = "Input4Name" Then
            NotifyPropertyChanged("Input4Name")
        End If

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

End Class
End Namespace
