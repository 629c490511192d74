''' <summary>
''' A fixed selection of stagehands, sorted once into whole groups, motors that belong to a group
''' (partial groups) and motors that belong to none. The Is... properties tell which kind of
''' selection it is, so jogging and quick cues can pick the manager that fits it.
''' </summary>
Public Class IdentityStagehandList

    Private ReadOnly _items As List(Of Stagehand)
    Private ReadOnly _motorGroupProvider As IMotorGroupProvider
    Private ReadOnly _groups As List(Of MotorGroup)
    Private ReadOnly _ungroupedMotors As List(Of Motor)
    Private ReadOnly _partialGroups As List(Of Motor)
    Private ReadOnly _lockedPartialGroups As List(Of Motor)

    ''' <summary>
    ''' The provider tells which group, if any, each selected motor belongs to.
    ''' </summary>
    Public Sub New(ByVal stagehands As IEnumerable(Of Stagehand), ByVal motorGroupProvider As IMotorGroupProvider)
        _items = New List(Of Stagehand)(stagehands)
        _motorGroupProvider = motorGroupProvider

        _groups = _items.OfType(Of MotorGroup).ToList()
        _ungroupedMotors = New List(Of Motor)
        _partialGroups = New List(Of Motor)
        _lockedPartialGroups = New List(Of Motor)

        For Each mtr As Motor In _items.OfType(Of Motor).Where(Function(m) Not TypeOf m Is MotorGroup)
            Dim parentGroup As MotorGroup = _motorGroupProvider.GetGroupMotorFromChildMotor(mtr)
            If parentGroup Is Nothing Then
                _ungroupedMotors.Add(mtr)
            Else
                _partialGroups.Add(mtr)
                If parentGroup.IsLocked Then
                    _lockedPartialGroups.Add(mtr)
                End If
            End If
        Next
    End Sub

    Public ReadOnly Property Items As List(Of Stagehand)
        Get
            Return _items
        End Get
    End Property

    Public ReadOnly Property MotorGroupProvider As IMotorGroupProvider
        Get
            Return _motorGroupProvider
        End Get
    End Property

    ''' <summary>
    ''' The selected groups, each selected as a whole.
    ''' </summary>
    Public ReadOnly Property Groups As List(Of MotorGroup)
        Get
            Return _groups
        End Get
    End Property

    ''' <summary>
    ''' The selected motors that belong to no group.
    ''' </summary>
    Public ReadOnly Property UngroupedMotors As List(Of Motor)
        Get
            Return _ungroupedMotors
        End Get
    End Property

    ''' <summary>
    ''' The selected motors that belong to a group, selected without their group.
    ''' </summary>
    Public ReadOnly Property PartialGroups As List(Of Motor)
        Get
            Return _partialGroups
        End Get
    End Property

    Public ReadOnly Property IsEmpty As Boolean
        Get
            Return _items.Count = 0
        End Get
    End Property

    Public ReadOnly Property IsUngroupedMotors As Boolean
        Get
            Return Not IsEmpty AndAlso _ungroupedMotors.Count = _items.Count
        End Get
    End Property

    Public ReadOnly Property IsGroups As Boolean
        Get
            Return Not IsEmpty AndAlso _groups.Count = _items.Count
        End Get
    End Property

    Public ReadOnly Property IsFxs As Boolean
        Get
            Return Not IsEmpty AndAlso _items.All(Function(s) TypeOf s Is Fx)
        End Get
    End Property

    ''' <summary>
    ''' Only motors taken from groups, none of them from a locked group.
    ''' </summary>
    Public ReadOnly Property IsPartialGroups As Boolean
        Get
            Return Not IsEmpty AndAlso _partialGroups.Count = _items.Count AndAlso _lockedPartialGroups.Count = 0
        End Get
    End Property

    ''' <summary>
    ''' Some selected motor belongs to a locked group, which may only move as a whole.
    ''' </summary>
    Public ReadOnly Property IsLockedPartialGroups As Boolean
        Get
            Return _lockedPartialGroups.Count > 0
        End Get
    End Property

    ''' <summary>
    ''' Only motors and groups, of at least two of the three kinds (ungrouped motors, partial
    ''' groups, whole groups), and none from a locked group.
    ''' </summary>
    Public ReadOnly Property IsGroupsAndMotors As Boolean
        Get
            If IsEmpty OrElse IsVariousStagehands OrElse IsLockedPartialGroups Then
                Return False
            End If
            Dim kinds As Integer = 0
            If _ungroupedMotors.Count > 0 Then kinds += 1
            If _partialGroups.Count > 0 Then kinds += 1
            If _groups.Count > 0 Then kinds += 1
            Return kinds > 1
        End Get
    End Property

    ''' <summary>
    ''' The selection holds a stagehand that is not a motor, which no motor jog or quick cue can
    ''' move.
    ''' </summary>
    Public ReadOnly Property IsVariousStagehands As Boolean
        Get
            Return _items.Any(Function(s) Not TypeOf s Is Motor)
        End Get
    End Property

End Class
