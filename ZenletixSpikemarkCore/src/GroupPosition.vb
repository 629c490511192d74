' Aggregates the positions of a motor group's motors into one group position. It listens to the
' group's motor collection, attaches a handler to each added motor's position and detaches it on
' removal. Every collection change, and every child Value change, recomputes the average, the
' standard deviation, the spread between the lowest and highest motor, and which motors hold those
' extremes. Limits and tolerance set on the group are copied into every current child position,
' while units are read from the first motor. The constructor casts the given Stagehand to
' MotorGroup and subscribes straight away.
Imports System.Collections.ObjectModel
Imports System.Collections.Specialized
Imports System.ComponentModel

''' <summary>
''' Position functionality for a motor group
''' </summary>
Public Class GroupPosition
    Inherits Position

    ''' <summary>
    ''' The stagehand given to the constructor, cast once; its Motors collection is the only source
    ''' for every aggregate computed here.
    ''' </summary>
    Private ReadOnly _motorGroup As MotorGroup
    ''' <summary>
    ''' Guards the min/max scan so two concurrent recalculations cannot interleave their writes of
    ''' Delta and the extreme motors; the average calculation does not take this lock.
    ''' </summary>
    Private _positionLock As New Object
    ''' <summary>
    ''' Cached mean of the child Value readings; the base Value would convert a raw encoder count,
    ''' which a group does not have.
    ''' </summary>
    Private _avgPos As Double = 0
    ''' <summary>
    ''' Raised while limit or tolerance values are copied into the children and lowered when each
    ''' copy loop ends.
    ''' </summary>
    Private _updatingGroupProperty As Boolean = False
    Private _posSTD As Double = 0
    Private _delta As Double

    Private _motorWithMinPosition As Motor
    Private _motorWithMaxPosition As Motor

    Public Sub New(hand As Stagehand, state As GetState)
        MyBase.New(hand, state)

        ' Throws InvalidCastException if hand is not a MotorGroup. Only motors that arrive through
        ' a later Add notification get their Position change handler attached here.
        _motorGroup = CType(hand, MotorGroup)
        AddHandler _motorGroup.Motors.CollectionChanged, AddressOf HandleMotorsCollectionChanged
    End Sub

    ''' <summary>
    ''' Overrides the base setter, which would send a define-home command; here a write only caches
    ''' the aggregate, and the 0.001 tolerance keeps jitter from raising change notifications.
    ''' </summary>
    Public Overrides Property Value As Double
        Get
            Return _avgPos
        End Get
        Set(value As Double)
            If Not Doubles.AreEqual(value, _avgPos, 0.001) Then
                _avgPos = value
                NotifyPropertyChanged()
            End If
        End Set
    End Property

    ''' <summary>
    ''' Holds the spread computed by CalculateAveragePosition, whereas the base STD always reads 0.
    ''' </summary>
    Public Overrides Property STD As Double
        Get
            Return _posSTD
        End Get
        Set(value As Double)
            If Not Doubles.AreEqual(value, _posSTD, 0.001) Then
                _posSTD = value
                NotifyPropertyChanged()
            End If
        End Set
    End Property

    ''' <summary>
    ''' Difference between the highest and lowest child Value, written by CalculatePositionDelta.
    ''' </summary>
    Public Overrides Property Delta As Double
        Get
            Return _delta
        End Get
        Set(value As Double)
            If Not Doubles.AreEqual(value, _delta, 0.001) Then
                _delta = value
                NotifyPropertyChanged()
            End If
        End Set
    End Property

    Public Overrides Property Units As PositionUnits
        Get
            ' With no motors the group reports counts; otherwise it reports whatever the first
            ' motor uses, and units of the other motors are not compared.
            If _motorGroup.Motors.Count < 1 Then
                Return PositionUnits.counts
            Else
                Return _motorGroup.Motors(0).Position.Units
            End If
        End Get
        Set(value As PositionUnits)
            ' Units are derived from the motors and cannot be set.
        End Set
    End Property

    Public Property MotorWithMinPosition As Motor
        Get
            Return _motorWithMinPosition
        End Get
        Set(value As Motor)
            If value IsNot _motorWithMinPosition Then
                _motorWithMinPosition = value
                NotifyPropertyChanged()
            End If
        End Set
    End Property

    Public Property MotorWithMaxPosition As Motor
        Get
            Return _motorWithMaxPosition
        End Get
        Set(value As Motor)
            If value IsNot _motorWithMaxPosition Then
                _motorWithMaxPosition = value
                NotifyPropertyChanged()
            End If
        End Set
    End Property

    Private _maxForward As Double = 1
    ''' <summary>
    ''' Unlike the base property, no clamping happens here; each child's own MaxForward setter
    ''' clamps against its MinReverse and encoder range, so a child may hold a different value than
    ''' the group.
    ''' </summary>
    Public Overrides Property MaxForward As Double
        Get
            Return _maxForward
        End Get
        Set(value As Double)
            If Not Doubles.AreEqual(value, _maxForward, 0.001) Then
                _maxForward = value
                UpdateChildMaxForward()

                NotifyPropertyChanged()

                IsDirty = True
            End If
        End Set
    End Property

    Private _minReverse As Double = 0
    Public Overrides Property MinReverse As Double
        Get
            Return _minReverse
        End Get
        Set(value As Double)
            If Not Doubles.AreEqual(value, _minReverse, 0.001) Then
                _minReverse = value
                UpdateChildMinReverse()
                NotifyPropertyChanged()

                IsDirty = True
            End If
        End Set
    End Property

    Private _targetTolerance As Double = 0.25
    Public Overrides Property Tolerance As Double
        Get
            Return _targetTolerance
        End Get
        Set(value As Double)
            If Not Doubles.AreEqual(value, _targetTolerance, 0.001) Then
                _targetTolerance = value
                UpdateChildTargetTolerance()

                ' The notification uses the name TargetTolerance, as the base class does, so
                ' bindings must listen for that name rather than Tolerance.
                NotifyPropertyChanged("TargetTolerance")

                IsDirty = True
            End If
        End Set
    End Property


    Private Sub UpdateChildMaxForward()
        _updatingGroupProperty = True
        For Each m As Motor In _motorGroup.Motors
            m.Position.MaxForward = MaxForward
        Next
        _updatingGroupProperty = False
    End Sub

    Private Sub UpdateChildMinReverse()
        _updatingGroupProperty = True
        For Each m As Motor In _motorGroup.Motors
            m.Position.MinReverse = MinReverse
        Next
        _updatingGroupProperty = False
    End Sub

    Private Sub UpdateChildTargetTolerance()
        _updatingGroupProperty = True
        For Each m As Motor In _motorGroup.Motors
            m.Position.Tolerance = Tolerance
        Next
        _updatingGroupProperty = False
    End Sub

    ''' <summary>
    ''' Updates the delta and the motors with the minimum and maximum position for all child positions 
    ''' </summary>
    Private Sub CalculatePositionDelta()
        ' An empty group leaves the previous Delta and extreme motors untouched.
        If _motorGroup.Motors.Count = 0 Then
            Return
        End If

        SyncLock _positionLock
            Dim minMotor As Motor = _motorGroup.Motors(0)
            Dim maxMotor As Motor = _motorGroup.Motors(0)

            ' Strict comparisons keep the earliest motor on ties; for example values 2.0, 5.5,
            ' 3.0, 5.5 make the first motor the minimum, the second the maximum, and Delta 3.5.
            For Each motor As Motor In _motorGroup.Motors
                If motor.Position.Value < minMotor.Position.Value Then
                    minMotor = motor
                End If

                If motor.Position.Value > maxMotor.Position.Value Then
                    maxMotor = motor
                End If
            Next

            Delta = maxMotor.Position.Value - minMotor.Position.Value
            MotorWithMinPosition = minMotor
            MotorWithMaxPosition = maxMotor
        End SyncLock
    End Sub

    Private Sub CalculateAveragePosition()
        ' The readings are copied into a list first so the average and the deviation come from the
        ' same snapshot.
        Dim sample As List(Of Double) =
            (From m In _motorGroup.Motors
             Select m.Position.Value).ToList()

        Value = Doubles.Average(sample)
        ' Value is assigned first so the deviation is taken around the newly stored average, or
        ' around the previous one when the change was within 0.001.
        STD = Doubles.STD(Value, sample)
    End Sub

    Private Sub HandleMotorsCollectionChanged(sender As Object, e As NotifyCollectionChangedEventArgs)
        'Handles the case when a motor is added to the group by listening 
        'for the collection changed event and wiring up child events at that time.
        If e.Action = NotifyCollectionChangedAction.Add Then
            For Each m As Motor In e.NewItems
                AddHandler m.Position.PropertyChanged, AddressOf HandleChildPositionChanged
            Next
        End If

        If e.Action = NotifyCollectionChangedAction.Remove Then
            For Each m As Motor In e.OldItems
                RemoveHandler m.Position.PropertyChanged, AddressOf HandleChildPositionChanged
            Next
        End If

        ' Membership changes alter the average, spread and extremes, and Units is announced
        ' because the first motor, which supplies it, may have changed.
        CalculateAveragePosition()
        CalculatePositionDelta()

        NotifyPropertyChanged(NameOf(Units))
    End Sub

    Private Sub HandleChildPositionChanged(sender As Object, e As PropertyChangedEventArgs)
        Select Case e.PropertyName
            ' NameOf(Value) is the literal "Value", matching the name a child Position raises from
            ' SetActualPosition and NotifyValueChanged.
            Case NameOf(Value)
                CalculateAveragePosition()
                CalculatePositionDelta()
            ' A child unit change is forwarded so listeners re-read the group Units taken from the
            ' first motor.
            Case NameOf(Units)
                NotifyPropertyChanged(NameOf(Units))
        End Select
    End Sub


End Class
