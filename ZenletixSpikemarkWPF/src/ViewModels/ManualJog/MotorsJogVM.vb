' Base view model for jogging motors by hand. It turns a direction choice and a slider speed into
' commands for an IJogManager, and derives direction labels from the stagehands that manager
' controls. Replacing the manager ends any jog still running on the old one and recomputes the
' labels. A jog runs StartJog, then any number of Speed changes, then EndJog, which stops the
' manager and returns the speed to neutral.
Imports Zenletix.SpikemarkCore
Imports Zenletix.SpikemarkCore.Jogging

Namespace ViewModels.ManualJog
Public MustInherit Class MotorsJogVM
    Inherits ManualJogVM

    Private Const VARIES_FORWARD_LABEL As String = "Fwd (varies)"
    Private Const VARIES_REVERSE_LABEL As String = "Rev (varies)"

    Private _jogManager As IJogManager
    Private _fwdDirection As Boolean = True
    Private _revDirection As Boolean = False
    Private _speed As Integer
    Private Const ZERO_SPEED As Integer = 128
    Private Const MANUAL_SPEED_UPDATE_INTERVAL As Int32 = 100

    Private _MaxSpeedValue As Integer = 127
    Private _forwardLabel As String = ""
    Private _reverseLabel As String = ""

    Public Sub New()
        JogEnabled = True
    End Sub

    Public ReadOnly Property MaxSpeedValue As Integer
        Get
            Return _MaxSpeedValue
        End Get
    End Property

    Public Property FwdDirection As Boolean
        Get
            Return _fwdDirection
        End Get
        Set(ByVal value As Boolean)
            ' The two direction flags are kept opposite to each other. Both change notifications
            ' are raised because setting one flips the other.
            If value = _fwdDirection Then Return
            _fwdDirection = value
            _revDirection = Not _fwdDirection
            NotifyPropertyChanged("FwdDirection")
            NotifyPropertyChanged("RevDirection")
        End Set
    End Property

    Public Property RevDirection As Boolean
        Get
            Return _revDirection
        End Get
        Set(ByVal value As Boolean)
            If value = _revDirection Then Return
            _revDirection = value
            _fwdDirection = Not _revDirection
            NotifyPropertyChanged("RevDirection")
            NotifyPropertyChanged("FwdDirection")
        End Set
    End Property

    Public Property ForwardLabel As String
        Get
            Return _forwardLabel
        End Get
        Set(ByVal value As String)
            If _forwardLabel = value Then Return
            _forwardLabel = value
            NotifyPropertyChanged("ForwardLabel")
        End Set
    End Property

    Public Property ReverseLabel As String
        Get
            Return _reverseLabel
        End Get
        Set(ByVal value As String)
            If _reverseLabel = value Then Return
            _reverseLabel = value
            NotifyPropertyChanged("ReverseLabel")
        End Set
    End Property

    Public Property Speed As Integer
        Get
            Return _speed
        End Get
        Set(ByVal value As Integer)
            ' Without a manager the value is dropped and no notification is raised.
            If JogManager Is Nothing Then Return
            _speed = value
            Call JogManager.ChangeJogSpeed(TranslateSpeedValue(_speed))
            Call NotifyPropertyChanged("Speed")
        End Set
    End Property

    ''' <summary>
    ''' RevDirection is checked first. Example: slider 100 gives 228 forward and 28 in reverse; 0
    ''' gives the neutral 128 either way.
    ''' </summary>
    Private Function TranslateSpeedValue(sliderValue As Integer) As Integer
        If RevDirection Then
            Const multiplier As Integer = ZERO_SPEED
            Return multiplier - sliderValue
        ElseIf FwdDirection Then
            Const multiplier As Integer = ZERO_SPEED
            Return multiplier + sliderValue
        Else
            Return ZERO_SPEED
        End If
    End Function

    Public Overrides Sub StartJog()
        If JogManager Is Nothing Then Exit Sub
        JogManager.PrepJog()
        ' The jog starts at the neutral speed, so nothing moves until Speed is set.
        JogManager.StartJog(ZERO_SPEED)
    End Sub

    Public Overrides Sub EndJog()
        ' Requires a JogManager. Speed = 0 then sends the neutral 128 to the manager after the jog
        ' has ended.
        JogManager.EndJog()
        Speed = 0
    End Sub

    Public Overrides Property JogManager As IJogManager
        Get
            Return _jogManager
        End Get
        Set(ByVal value As IJogManager)
            ' Assigning the same manager again is ignored, so its jog is not ended.
            If value Is _jogManager Then Return
            SetJogManager(value)
        End Set
    End Property

    Private Sub SetJogManager(ByVal newJogManager As IJogManager)
        If _jogManager IsNot Nothing AndAlso _jogManager.IsJogging Then _jogManager.EndJog()
        _jogManager = newJogManager
        CalculateLabels()
        NotifyPropertyChanged("JogManager")
    End Sub

    Private Sub CalculateLabels()
        ' With no manager or no stagehands, both labels are cleared rather than showing the varies
        ' text.
        If _jogManager Is Nothing OrElse _jogManager.Stagehands Is Nothing OrElse _jogManager.Stagehands.Items.Count < 1 Then
            ForwardLabel = ""
            ReverseLabel = ""
            Exit Sub
        End If

        Dim fwdLabel As String
        Dim revLabel As String

        fwdLabel = _jogManager.Stagehands.Items(0).FwdLabel
        revLabel = _jogManager.Stagehands.Items(0).RevLabel

        ' A label survives only if every stagehand has the same one; any difference blanks it.
        ' Example: Up and Up give Up, while Up and Down give the varies label. A shared empty
        ' label is also shown as varies.
        For Each currentStagehand As Stagehand In _jogManager.Stagehands.Items
            If currentStagehand.FwdLabel <> fwdLabel Then
                fwdLabel = ""
            End If

            If currentStagehand.RevLabel <> revLabel Then
                revLabel = ""
            End If
        Next

        ForwardLabel = If(fwdLabel = "", VARIES_FORWARD_LABEL, fwdLabel)
        ReverseLabel = If(revLabel = "", VARIES_REVERSE_LABEL, revLabel)
    End Sub

    Public Sub SetLabels(ByVal newFwdLabel As String, ByVal newRevLabel As String)
        ' Writes the chosen labels onto every controlled stagehand, so CalculateLabels afterwards
        ' finds them equal. With no stagehands nothing changes, not even the displayed labels.
        If _jogManager Is Nothing OrElse _jogManager.Stagehands Is Nothing OrElse _jogManager.Stagehands.Items.Count < 1 Then Exit Sub
        ForwardLabel = newFwdLabel
        ReverseLabel = newRevLabel

        For Each currentStagehand As Stagehand In _jogManager.Stagehands.Items
            currentStagehand.FwdLabel = ForwardLabel
            currentStagehand.RevLabel = ReverseLabel
        Next
    End Sub
End Class
End Namespace
