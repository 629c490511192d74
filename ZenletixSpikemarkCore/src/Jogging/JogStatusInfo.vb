Namespace Jogging
''' <summary>
''' Information about the current status of a jog (rig).
''' Used for updating rig status in a display to the user.
''' </summary>
Public Structure JogStatusInfo
    ''' <summary>
    ''' Me.New() zero-fills the structure before the fields are set. A default JogStatusInfo has
    ''' Nothing strings and IsJogging False. Its values cannot change after construction.
    ''' </summary>
    Public Sub New(ByVal _jogName As String, ByVal _jogPos As String, ByVal _jogFaults As String, ByVal _isJogging As Boolean)
        Me.New()
        Me._JoggingName = _jogName
        Me._JoggingPosition = _jogPos
        Me._JoggingFaults = _jogFaults
        Me._IsJogging = _isJogging
    End Sub


    Private _JoggingName As String
    Public ReadOnly Property JoggingName() As String
        Get
            Return Me._JoggingName
        End Get
    End Property

    Private _JoggingPosition As String
    Public ReadOnly Property JoggingPosition() As String
        Get
            Return Me._JoggingPosition
        End Get
    End Property

    Private _JoggingFaults As String
    Public ReadOnly Property JoggingFaults() As String
        Get
            Return Me._JoggingFaults
        End Get
    End Property

    Private _IsJogging As Boolean
    Public ReadOnly Property IsJogging() As Boolean
        Get
            Return Me._IsJogging
        End Get
    End Property
End Structure
End Namespace
