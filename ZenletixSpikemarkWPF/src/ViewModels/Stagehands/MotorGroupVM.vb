' Wraps a MotorGroup model for WPF binding. It shows the group's speed, position and load-cell
' values as formatted strings, and it accepts edited values either as plain numbers or as
' equations. The constructor routes property changes from the group and from its Position, Speed
' and LoadCell objects into one handler. That handler maps model property names to the view-model
' names it raises through NotifyPropertyChanged. Changes to the group's Motors collection add or
' remove MotorVMs, which are built through a supplied delegate. Each child's Active flag and
' IsSelected flag keep ActiveMotors and ChildIsSelected current, and SpikeVMs mirror the group's
' Spikes collection.
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Media
Imports System.Windows.Threading
Imports Zenletix.SpikemarkCore
Imports Zenletix.SpikemarkCore.MotorStates
Imports Zenletix.SpikemarkCore.MotorStates.GroupStates
Imports Zenletix.SpikemarkCore.Auth.Aspects
Imports Zenletix.SpikemarkCore.EquationSolver
Imports Zenletix.SpikemarkCore.Spikes
Imports System.Collections.Specialized
Imports Zenletix.SpikemarkWPF.Commands.StagehandCommands

Namespace ViewModels.Stagehands
    ''' <summary>
    ''' The IsLocked flag decides whether spikes and sequence movements belong to the group as a
    ''' whole or are spread over its member motors.
    ''' </summary>
    Public Class MotorGroupVM

        Inherits StagehandVM

        ''' <summary>
        ''' Factory that turns a Stagehand into its view-model. It is Nothing when the one-argument
        ''' constructor is used, and then motors later added to the backing group get no MotorVM.
        ''' </summary>
        Private _getMotorVm As GetMotorVmDelegate

        ''' <summary>
        ''' Passes Nothing for both the motor factory and the tags delegate, so this instance never
        ''' builds MotorVMs for motors the group gains.
        ''' </summary>
        Public Sub New(mtrGrp As MotorGroup)
            Me.New(mtrGrp, Nothing, Nothing)

        End Sub

        ''' <summary>
        ''' Motors and ActiveMotors start empty here. They are filled only by later Add
        ''' notifications from BackingMotorGroup.Motors, or by calls to the public AddMotor.
        ''' </summary>
        Public Sub New(mtrGrp As MotorGroup, getMotorVmDelegate As GetMotorVmDelegate, myTagsDelegate As MyTagsDelegate)
            MyBase.New(mtrGrp, myTagsDelegate)
            _backingMotorGroup = mtrGrp
            _getMotorVm = getMotorVmDelegate

            ' Both collections are created before any handler is attached, so a notification
            ' arriving during construction never finds them as Nothing.
            _motors = New ObservableCollection(Of MotorVM)()
            _activeMotors = New ObservableCollection(Of MotorVM)()

            ' Existing spikes are copied before subscribing to Spikes.CollectionChanged, so each
            ' existing spike gets exactly one SpikeVM.
            PopulateSpikesFromBackingMotor()

            ' All four sources share one handler that compares only property names and never the
            ' sender. For example, a "Units" change from either Position or LoadCell refreshes
            ' PositionUnits, PositionDeltaDisplay and TotalWeightDisplay.
            AddHandler BackingMotorGroup.PropertyChanged, AddressOf HandleBackingMotorGroupPropertyChanged
            AddHandler BackingMotorGroup.Position.PropertyChanged, AddressOf HandleBackingMotorGroupPropertyChanged
            AddHandler BackingMotorGroup.Speed.PropertyChanged, AddressOf HandleBackingMotorGroupPropertyChanged
            AddHandler BackingMotorGroup.LoadCell.PropertyChanged, AddressOf HandleBackingMotorGroupPropertyChanged
            AddHandler BackingMotorGroup.Motors.CollectionChanged, AddressOf HandleBackingMotorGroupMotorsChanged
            AddHandler BackingMotorGroup.Spikes.CollectionChanged, AddressOf SpikesCollectionChanged

        End Sub

#Region "Properties"
        Private ReadOnly _backingMotorGroup As MotorGroup

        ''' <summary>
        ''' Returns the backing stagehand's own ID, and the setter discards whatever value it is
        ''' given.
        ''' </summary>
        Public Overrides Property ParentId As Guid
            Get
                Return BackingStagehand.ID
            End Get
            Protected Set(value As Guid)
            End Set
        End Property

        Public ReadOnly Property BackingMotorGroup As MotorGroup
            Get
                Return _backingMotorGroup
            End Get
        End Property

        Public Overrides ReadOnly Property StagehandStateDescription As String
            Get
                Return ""
            End Get
        End Property

        Public Overrides ReadOnly Property StagehandStateBrush As Brush
            Get
                Return Brushes.Red
            End Get
        End Property

        ''' <summary>
        ''' Tests the runtime type of the group state in a fixed order, and the first match wins. A
        ''' state of any other type, or a Nothing state (TypeOf Nothing is False), falls through to
        ''' the disarmed brush.
        ''' </summary>
        Public Overrides ReadOnly Property StateBorderColor As SolidColorBrush
            Get
                If TypeOf BackingMotorGroup.State Is GroupMoveComplete Then
                    Return MotionColors.FinishedBackgroundBrush
                ElseIf TypeOf BackingMotorGroup.State Is GroupDisconnected Then
                    Return MotionColors.UnknownBackgroundBrush
                ElseIf TypeOf BackingMotorGroup.State Is GroupGroupFault Or TypeOf BackingMotorGroup.State Is GroupStopping Then
                    Return MotionColors.AbortedBackgroundBrush
                ElseIf TypeOf BackingMotorGroup.State Is GroupIdle Then
                    Return MotionColors.DisarmedBackgroundBrush
                ElseIf TypeOf BackingMotorGroup.State Is GroupGroupJoggingBase Then
                    Return MotionColors.ActiveLightBackgroundBrush
                ElseIf TypeOf BackingMotorGroup.State Is GroupMoveRunning Then
                    Return MotionColors.ActiveBackgroundBrush
                ElseIf TypeOf BackingMotorGroup.State Is GroupMoveLoaded Then
                    Return MotionColors.ArmedBackgroundBrush
                ElseIf TypeOf BackingMotorGroup.State Is GroupInactive Then
                    Return MotionColors.SleepBackgroundBrush
                End If
                Return MotionColors.DisarmedBackgroundBrush
            End Get
        End Property

        Public Overrides ReadOnly Property StagehandStateIconStyle As Style
            Get
                Return Nothing
            End Get
        End Property

        Private ReadOnly _motors As ObservableCollection(Of MotorVM)

        Public ReadOnly Property Motors As ObservableCollection(Of MotorVM)
            Get
                Return _motors
            End Get
        End Property

        Private ReadOnly _activeMotors As ObservableCollection(Of MotorVM)

        Public ReadOnly Property ActiveMotors As ObservableCollection(Of MotorVM)
            Get
                Return _activeMotors
            End Get
        End Property

        ''' <summary>
        ''' Recomputed on every read from a snapshot of Motors. HandleMotorVmPropertyChanged raises
        ''' its change notification whenever a child's IsSelected changes.
        ''' </summary>
        Public ReadOnly Property ChildIsSelected As Boolean
            Get
                Return Motors.ToList().Any(Function(vm) vm.IsSelected)
            End Get
        End Property

        ''' <summary>
        ''' The getter formats Speed.Max through Doubles.TwoDecimalDouble. The setter is tagged with
        ''' the "Group Max Speed" permission name.
        ''' </summary>
        Public Property MaxSpeed As String
            Get
                Return Doubles.TwoDecimalDouble(BackingMotorGroup.Speed.Max)
            End Get
            <AuthorizationAspect(PermissionName:="Group Max Speed")>
            Set(value As String)
                ' Double.TryParse with the current culture is tried first, so text like "12.5" is
                ' stored directly. Text that fails, such as "10*2", is passed to
                ' EquationSolver.Solve. A NaN result leaves the model untouched, and any other
                ' result is stored.
                Dim maxSpeed_result As Double
                ' Try to parse first, then try to solve as equation
                If Not Double.TryParse(value, maxSpeed_result) Then
                    maxSpeed_result = EquationSolver.Solve(value)
                    If Double.IsNaN(maxSpeed_result) Then
                        Exit Property
                    End If
                End If
                ' The handler maps Speed's "Max" notification back to MaxSpeed, so the displayed
                ' text refreshes after this write.
                BackingMotorGroup.Speed.Max = maxSpeed_result
            End Set
        End Property

        ''' <summary>
        ''' Bound to Speed.DefaultValue. The handler raises DefaultSpeed when Speed reports
        ''' "DefaultValue".
        ''' </summary>
        Public Property DefaultSpeed As String
            Get
                Return Doubles.TwoDecimalDouble(BackingMotorGroup.Speed.DefaultValue)
            End Get
            <AuthorizationAspect(PermissionName:="Group Default Speed")>
            Set(value As String)
                ' Same parse-then-solve sequence as MaxSpeed. Unparseable text that the solver
                ' turns into NaN is dropped silently.
                Dim defaultSpeed_result As Double
                ' Try to parse first, then try to solve as equation
                If Not Double.TryParse(value, defaultSpeed_result) Then
                    defaultSpeed_result = EquationSolver.Solve(value)
                    If Double.IsNaN(defaultSpeed_result) Then
                        Exit Property
                    End If
                End If
                BackingMotorGroup.Speed.DefaultValue = defaultSpeed_result
            End Set
        End Property

        ''' <summary>
        ''' Reads and writes Speed.DefaultAccel, under the "Group Default Accel" permission name.
        ''' </summary>
        Public Property DefaultAccel As String
            Get
                Return Doubles.TwoDecimalDouble(BackingMotorGroup.Speed.DefaultAccel)
            End Get
            <AuthorizationAspect(PermissionName:="Group Default Accel")>
            Set(value As String)
                Dim defaultAccel_result As Double
                ' Try to parse first, then try to solve as equation
                If Not Double.TryParse(value, defaultAccel_result) Then
                    defaultAccel_result = EquationSolver.Solve(value)
                    If Double.IsNaN(defaultAccel_result) Then
                        Exit Property
                    End If
                End If
                BackingMotorGroup.Speed.DefaultAccel = defaultAccel_result
            End Set
        End Property

        ''' <summary>
        ''' Reads and writes Speed.DefaultDecel, under the "Group Default Decel" permission name.
        ''' </summary>
        Public Property DefaultDecel As String
            Get
                Return Doubles.TwoDecimalDouble(BackingMotorGroup.Speed.DefaultDecel)
            End Get
            <AuthorizationAspect(PermissionName:="Group Default Decel")>
            Set(value As String)
                Dim defaultDecel_result As Double
                ' Try to parse first, then try to solve as equation
                If Not Double.TryParse(value, defaultDecel_result) Then
                    defaultDecel_result = EquationSolver.Solve(value)
                    If Double.IsNaN(defaultDecel_result) Then
                        Exit Property
                    End If
                End If
                BackingMotorGroup.Speed.DefaultDecel = defaultDecel_result
            End Set
        End Property

        ''' <summary>
        ''' Displayed with two decimals, but stored as an Integer by the setter.
        ''' </summary>
        Public Property MaxJoggingPercentage As String
            Get
                Return Doubles.TwoDecimalDouble(BackingMotorGroup.Speed.MaxJoggingPercentage)
            End Get
            <AuthorizationAspect(PermissionName:="Group Max Jog Percent")>
            Set(value As String)
                Dim maxJoggingPercentage_result As Double
                ' Try to parse first, then try to solve as equation
                If Not Double.TryParse(value, maxJoggingPercentage_result) Then
                    maxJoggingPercentage_result = EquationSolver.Solve(value)
                    If Double.IsNaN(maxJoggingPercentage_result) Then
                        Exit Property
                    End If
                End If
                ' CInt rounds halves to even, so 12.5 is stored as 12 and 13.5 as 14. A solver
                ' result outside the Integer range, or an infinity, makes CInt throw an
                ' OverflowException.
                BackingMotorGroup.Speed.MaxJoggingPercentage = CInt(maxJoggingPercentage_result)
            End Set
        End Property

        Public Property MinJoggingPercentage As String
            Get
                Return Doubles.TwoDecimalDouble(BackingMotorGroup.Speed.MinJoggingPercentage)
            End Get
            <AuthorizationAspect(PermissionName:="Group Min Jog Percent")>
            Set(value As String)
                Dim minJoggingPercentage_result As Double
                ' Try to parse first, then try to solve as equation
                If Not Double.TryParse(value, minJoggingPercentage_result) Then
                    minJoggingPercentage_result = EquationSolver.Solve(value)
                    If Double.IsNaN(minJoggingPercentage_result) Then
                        Exit Property
                    End If
                End If
                ' Same integer conversion as MaxJoggingPercentage, so 7.5 becomes 8 and 6.5
                ' becomes 6.
                BackingMotorGroup.Speed.MinJoggingPercentage = CInt(minJoggingPercentage_result)
            End Set
        End Property

        ''' <summary>
        ''' Reads and writes Position.MaxForward. The handler raises this property when Position
        ''' reports "MaxForward".
        ''' </summary>
        Public Property MaxForwardPosition As String
            Get
                Return Doubles.TwoDecimalDouble(BackingMotorGroup.Position.MaxForward)
            End Get
            <AuthorizationAspect(PermissionName:="Group Max Forward Position")>
            Set(value As String)
                Dim maxForward_result As Double
                ' Try to parse first, then try to solve as equation
                If Not Double.TryParse(value, maxForward_result) Then
                    maxForward_result = EquationSolver.Solve(value)
                    If Double.IsNaN(maxForward_result) Then
                        Exit Property
                    End If
                End If
                BackingMotorGroup.Position.MaxForward = maxForward_result
            End Set
        End Property

        ''' <summary>
        ''' Reads and writes Position.MinReverse. The handler raises this property when Position
        ''' reports "MinReverse".
        ''' </summary>
        Public Property MinReversePosition As String
            Get
                Return Doubles.TwoDecimalDouble(BackingMotorGroup.Position.MinReverse)
            End Get
            <AuthorizationAspect(PermissionName:="Group Min Reverse Position")>
            Set(value As String)
                Dim minReverse_result As Double
                ' Try to parse first, then try to solve as equation
                If Not Double.TryParse(value, minReverse_result) Then
                    minReverse_result = EquationSolver.Solve(value)
                    If Double.IsNaN(minReverse_result) Then
                        Exit Property
                    End If
                End If
                BackingMotorGroup.Position.MinReverse = minReverse_result
            End Set
        End Property

        ''' <summary>
        ''' Reads and writes Position.Tolerance, using the same parse-then-solve setter as the other
        ''' fields.
        ''' </summary>
        Public Property TargetTolerance As String
            Get
                Return Doubles.TwoDecimalDouble(BackingMotorGroup.Position.Tolerance)
            End Get
            <AuthorizationAspect(PermissionName:="Group Target Tolerance")>
            Set(value As String)
                Dim targetTolerance_result As Double
                ' Try to parse first, then try to solve as equation
                If Not Double.TryParse(value, targetTolerance_result) Then
                    targetTolerance_result = EquationSolver.Solve(value)
                    If Double.IsNaN(targetTolerance_result) Then
                        Exit Property
                    End If
                End If
                BackingMotorGroup.Position.Tolerance = targetTolerance_result
            End Set
        End Property

        ''' <summary>
        ''' Output has the shape "mean ± deviation" followed directly by the unit symbol. The mean
        ''' itself carries no unit. The text is refreshed when Position reports either "Value" or
        ''' "STD".
        ''' </summary>
        Public ReadOnly Property AvgPosition As String
            Get
                Return String.Format("{0} ± {1}{2}", Doubles.TwoDecimalDouble(BackingMotorGroup.Position.Value), Doubles.TwoDecimalDouble(BackingMotorGroup.Position.STD), PositionUnits)
            End Get
        End Property


        ''' <summary>
        ''' Mean position only, with no deviation and no units.
        ''' </summary>
        Public ReadOnly Property AvgPositionOnly As String
            Get
                Return String.Format("{0}", Doubles.TwoDecimalDouble(BackingMotorGroup.Position.Value))
            End Get
        End Property

        ''' <summary>
        ''' Converts the Position.Units enum to its display symbol through
        ''' Position.ConvertEnumToSymbol.
        ''' </summary>
        Public ReadOnly Property PositionUnits As String
            Get
                Return Position.ConvertEnumToSymbol(BackingMotorGroup.Position.Units)
            End Get
        End Property

        Public ReadOnly Property PositionDelta As String
            Get
                Return Doubles.TwoDecimalDouble(BackingMotorGroup.Position.Delta)
            End Get
        End Property

        ''' <summary>
        ''' Prefixes the two-decimal delta with "PΔ " and appends the unit symbol with no space
        ''' between them.
        ''' </summary>
        Public ReadOnly Property PositionDeltaDisplay As String
            Get
                Return String.Format("PΔ {0}{1}", PositionDelta, PositionUnits)
            End Get
        End Property

        ''' <summary>
        ''' This is the formatted string representing total weight
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public ReadOnly Property TotalWeightDisplay As String
            Get
                ' Scaled load with one decimal, followed directly by the unit symbol from
                ' LoadUnitsSymbol.
                Return String.Format("{0}{1}", Doubles.OneDecimalDouble(BackingMotorGroup.LoadCell.ScaledValue), LoadUnitsSymbol)
            End Get
        End Property

        ''' <summary>
        ''' Load cells in groups are connected on a channel 
        ''' the average of all the loadcells in a group is returned in the load cell value
        ''' the loadcell is considered to be attached to the group only if all attached motors have an attached load cell
        ''' </summary>
        Public ReadOnly Property LoadCellVisibility As Visibility
            Get
                ' Uses Hidden rather than Collapsed, so the load-cell area keeps its layout space
                ' while disconnected.
                If BackingMotorGroup.LoadCell.IsConnected Then
                    Return Visibility.Visible
                Else
                    Return Visibility.Hidden
                End If
            End Get
        End Property

        Public ReadOnly Property GroupHardwareErrorVis As Visibility
            Get
                ' The error indicator is shown, and collapsed otherwise, only when the group
                ' reports it may not be grouped.
                If _backingMotorGroup.AllowedToBeGrouped Then
                    Return Visibility.Collapsed
                Else
                    Return Visibility.Visible
                End If
            End Get
        End Property

        Public ReadOnly Property NewGroupJogAllowed As Visibility
            Get
                ' Visible when the flag is False. The bound element therefore appears when a jog
                ' is not good to start.
                If _backingMotorGroup.SwitchBoardIsDeadJogIsGoodToStart Then
                    Return Visibility.Collapsed
                Else
                    Return Visibility.Visible
                End If
            End Get
        End Property


        Public ReadOnly Property LoadUnitsSymbol As String
            Get
                ' check if it has any motors, if not return blank string -- otherwise throws null exception setting loadcell
                'that first becomes an issue when creating a group, it will throw null exception
                ' the LoadCell is created only after the first motor is selected and added to the blank group
                If _backingMotorGroup.Motors.Count < 1 Then
                    Return ""
                End If

                ' Return abbreviation to units of measure
                Select Case BackingMotorGroup.LoadCell.Units
                    Case LoadCellUnits.Kilograms
                        Return "kg"
                    Case Else
                        Return "lb"
                End Select
            End Get
        End Property

        ''' <summary>
        ''' The spike's destination depends on the lock state of the group.
        ''' </summary>
        Public Overrides Sub AddNewSpike(newName As String, Optional spikePosition As Double = Double.NaN)
            If BackingMotorGroup.IsLocked Then
                ' On a locked group, the default NaN position means "here". For example, with
                ' Position.Value at 3.2, AddNewSpike("A") stores a spike at 3.2. Adding it fires
                ' Spikes.CollectionChanged, and SpikesCollectionChanged then creates the matching
                ' SpikeVM.
                spikePosition = If(Double.IsNaN(spikePosition), BackingMotorGroup.Position.Value, spikePosition)
                BackingMotorGroup.Spikes.Add(New Spike(newName, spikePosition))
            Else
                ' On an unlocked group, each member MotorVM receives the same name and the
                ' unchanged position, NaN included, so every motor resolves the position itself.
                For Each motor In Motors
                    motor.AddNewSpike(newName, spikePosition)
                Next
            End If
        End Sub

        ''' <summary>
        ''' A locked group is added as one locked group movement, and an unlocked group as a plain
        ''' group movement. Either way, this view-model is returned.
        ''' </summary>
        Public Overrides Function AddToSequenceStep(sequenceStepVM As SequenceStepVM) As IAddableToSequenceStep
            If BackingMotorGroup.IsLocked Then
                sequenceStepVM.BackingSequenceStep.AddNewLockedGroupMovement(BackingMotorGroup)
            Else
                sequenceStepVM.BackingSequenceStep.AddNewGroupMovement(BackingMotorGroup)
            End If
            Return Me
        End Function

        ''' <summary>
        ''' Any exception yields a transparent brush. That covers a missing resource (FindResource
        ''' throws), no current Application, or a resource that is not a Brush.
        ''' </summary>
        Public ReadOnly Property GroupIcon As Brush
            Get
                Try
                    If _backingMotorGroup.IsLocked Then
                        Return Application.Current.FindResource("LockIcon")

                    End If

                    Return Application.Current.FindResource("UnlockedIcon")
                Catch e As Exception
                    Return Brushes.Transparent
                End Try
            End Get
        End Property

#End Region

        ''' <summary>
        ''' The base handling always runs first. Only a MotorVM carried under
        ''' ADDABLE_TO_SEQUENCE_STEP_TYPE is handled here. Any other payload leaves e.Handled as it
        ''' was, so the event keeps routing.
        ''' </summary>
        Public Overrides Sub OnDrop(e As DragEventArgs)
            MyBase.OnDrop(e)

            ' get the data out of the drop operation
            Dim draggedData = e.Data.GetData(ADDABLE_TO_SEQUENCE_STEP_TYPE)

            If draggedData Is Nothing Then
                Exit Sub
            End If

            ' try to cast it to something we know how to handle
            Dim vmToAdd = TryCast(draggedData, MotorVM)

            If vmToAdd Is Nothing Then
                Exit Sub
            End If

            ' use command to add the motor to this group
            Dim cmd As New AddOrCreateGroupCommand()
            ' The dropped motor is passed as a one-item list with this group as the target.
            ' e.Handled is set only after the command has run.
            Dim param As New AddOrCreateGroupCommandParameter() With {.Group = Me, .Motors = New List(Of MotorVM) From {vmToAdd}}
            cmd.Execute(param)

            e.Handled = True
        End Sub

#Region "Motor Moniturng"


        ''' <summary>
        ''' The declared return type is StagehandVM, but AddMotor(Motor) casts the result with
        ''' DirectCast. A factory returning a different StagehandVM subtype for a motor would
        ''' therefore throw an InvalidCastException.
        ''' </summary>
        Public Delegate Function GetMotorVmDelegate(motor As Stagehand) As StagehandVM

        ''' <summary>
        ''' Nothing is ignored. There is no duplicate check, so adding the same VM twice gives two
        ''' list entries and two subscriptions to each event.
        ''' </summary>
        Public Sub AddMotor(motorVm As MotorVM)
            If motorVm Is Nothing Then
                Exit Sub
            End If

            ' add the motor VM to the list of motors in this group
            Motors.Add(motorVm)

            ' handle changes to the motor's state
            AddHandler motorVm.BackingMotor.PropertyChanged, AddressOf HandleChildMotorPropertyChanged
            AddHandler motorVm.PropertyChanged, AddressOf HandleMotorVmPropertyChanged


            ' determine if the motor is active
            If motorVm.IsActive Then
                ActiveMotors.Add(motorVm)
            End If
        End Sub

        Private Sub AddMotor(motor As Motor)
            ' create the view-model
            If _getMotorVm Is Nothing Then
                Exit Sub
            End If

            ' A Nothing result passes through DirectCast as Nothing, and the public AddMotor then
            ' ignores it.
            Dim motorVm = DirectCast(_getMotorVm.Invoke(motor), MotorVM)

            ' add the motor VM to the list of motors in this group
            AddMotor(motorVm)
        End Sub

        ''' <summary>
        ''' Iterates over a copy, because Motors is changed inside the loop. Matches by reference
        ''' and removes every VM backed by this motor, detaching both handlers from each one.
        ''' </summary>
        Private Sub RemoveMotor(motor As Motor)
            For Each vm In Motors.ToList()
                ' check reference
                If Not vm.BackingMotor Is motor Then
                    Continue For
                End If

                ' remove it from motor collections
                Motors.Remove(vm)
                ActiveMotors.Remove(vm)

                ' stop listening for changes in state
                RemoveHandler vm.BackingMotor.PropertyChanged, AddressOf HandleChildMotorPropertyChanged
                RemoveHandler vm.PropertyChanged, AddressOf HandleMotorVmPropertyChanged
            Next
        End Sub

        ''' <summary>
        ''' Only Add and Remove are acted on. Replace, Move and Reset notifications leave Motors and
        ''' ActiveMotors unchanged.
        ''' </summary>
        Private Sub HandleBackingMotorGroupMotorsChanged(sender As Object, e As System.Collections.Specialized.NotifyCollectionChangedEventArgs)
            If e.Action = NotifyCollectionChangedAction.Add Then
                For Each m In e.NewItems
                    ' add it to our list
                    AddMotor(DirectCast(m, Motor))
                Next
            End If

            If e.Action = System.Collections.Specialized.NotifyCollectionChangedAction.Remove Then
                For Each m In e.OldItems
                    ' check if it is in our collection
                    RemoveMotor(DirectCast(m, Motor))
                Next

            End If
        End Sub ' HandleBackingMotorGroupMotorsChanged()

        ''' <summary>
        ''' Keeps ActiveMotors in step with each child's Active flag. It adds without checking
        ''' membership, while Remove on an absent VM does nothing.
        ''' </summary>
        Private Sub HandleChildMotorPropertyChanged(sender As Object, e As PropertyChangedEventArgs)
            ' we only care about activity changes
            If e.PropertyName <> "Active" Then
                Exit Sub
            End If

            ' get the motor
            Dim motor = DirectCast(sender, Motor)

            ' find the corresponding VM
            Dim motorVm = GetVmFromMotors(motor)

            ' determine if it has become active or inactive
            If motor.Active Then
                ' add to pool
                ActiveMotors.Add(motorVm)
            Else
                ' remove from pool
                ActiveMotors.Remove(motorVm)
            End If
        End Sub

        ''' <summary>
        ''' Matches by ID, unlike RemoveMotor, which matches by reference. Returns Nothing when no
        ''' VM has that ID.
        ''' </summary>
        Private Function GetVmFromMotors(motor As Motor) As MotorVM
            Return Motors.ToList().FirstOrDefault(Function(mvm) mvm.BackingStagehand.ID = motor.ID)
        End Function

        ''' <summary>
        ''' Re-raises ChildIsSelected so bindings re-evaluate the Any over the children.
        ''' </summary>
        Private Sub HandleMotorVmPropertyChanged(sender As Object, e As PropertyChangedEventArgs)
            ' watch for selected changes
            If e.PropertyName <> "IsSelected" Then
                Exit Sub
            End If

            NotifyPropertyChanged("ChildIsSelected")
        End Sub

#Region "Handlers"

        ''' <summary>
        ''' Translates model property names into view-model names. Some names fan out: "Units"
        ''' refreshes three display properties, "IsConnected" refreshes two, and both "Value" and
        ''' "STD" refresh AvgPosition.
        ''' </summary>
        Private Sub HandleBackingMotorGroupPropertyChanged(sender As Object, e As PropertyChangedEventArgs)
            If e.PropertyName = "State" Then
                NotifyPropertyChanged("StateBorderColor")
            End If

            ' "Max" comes from the Speed object. The group, Position and LoadCell share this
            ' handler and are not told apart.
            If e.PropertyName = "Max" Then
                NotifyPropertyChanged("MaxSpeed")

            End If

            If e.PropertyName = "DefaultValue" Then
                NotifyPropertyChanged("DefaultSpeed")
            End If

            If e.PropertyName = "DefaultAccel" Then
                NotifyPropertyChanged("DefaultAccel")
            End If

            If e.PropertyName = "DefaultDecel" Then
                NotifyPropertyChanged("DefaultDecel")
            End If

            If e.PropertyName = "MaxJoggingPercentage" Then
                NotifyPropertyChanged("MaxJoggingPercentage")
            End If

            If e.PropertyName = "MinJoggingPercentage" Then
                NotifyPropertyChanged("MinJoggingPercentage")
            End If

            If e.PropertyName = "MaxForward" Then
                NotifyPropertyChanged("MaxForwardPosition")
            End If

            If e.PropertyName = "MinReverse" Then
                NotifyPropertyChanged("MinReversePosition")
            End If

            If e.PropertyName = "TargetTolerance" Then
                NotifyPropertyChanged("TargetTolerance")
            End If
            If e.PropertyName = "Units" Then
                NotifyPropertyChanged("PositionUnits")
            End If
            If e.PropertyName = "Units" Then
                NotifyPropertyChanged("PositionDeltaDisplay")
            End If

            ' A "Delta" change refreshes both the raw delta and its labelled display.
            If e.PropertyName = "Delta" Then
                NotifyPropertyChanged("PositionDelta")
            End If

            If e.PropertyName = "Delta" Then
                NotifyPropertyChanged("PositionDeltaDisplay")
            End If

            If e.PropertyName = "Value" Then
                NotifyPropertyChanged("AvgPosition")
            End If

            If e.PropertyName = "STD" Then
                NotifyPropertyChanged("AvgPosition")
            End If

            If e.PropertyName = "ScaledValue" Then
                NotifyPropertyChanged("TotalWeightDisplay")
            End If
            If e.PropertyName = "Units" Then
                NotifyPropertyChanged("TotalWeightDisplay")
            End If

            If e.PropertyName = "IsConnected" Then
                NotifyPropertyChanged("TotalWeightDisplay")
            End If

            If e.PropertyName = "IsConnected" Then
                NotifyPropertyChanged("LoadCellVisibility")
            End If
            If e.PropertyName = "AllowedToBeGrouped" Then
                NotifyPropertyChanged("GroupHardwareErrorVis")
            End If

            If e.PropertyName = "SwitchBoardIsDeadJogIsGoodToStart" Then
                NotifyPropertyChanged("NewGroupJogAllowed")
            End If

        End Sub

#End Region

#End Region


#Region "Necessary Passthroughs"

        ''' <summary>
        ''' Each SpikeVM receives the group's Position and the group itself, so it can report its
        ''' distance from the group's current average position.
        ''' </summary>
        Private Sub PopulateSpikesFromBackingMotor()
            ' Populate observable collection with VMs based on model data
            For Each spike As Spikes.Spike In BackingMotorGroup.Spikes
                ' passing the motor so that the spike can report its position relative to the current position
                Spikes.Add(New Movements.SpikeVM(spike, BackingMotorGroup.Position, BackingMotorGroup))
            Next
        End Sub
        ''' <summary>
        ''' New spikes are appended at the end in event order, without using the event's index.
        ''' Replace and Move actions are ignored.
        ''' </summary>
        Private Sub SpikesCollectionChanged(sender As Object, e As NotifyCollectionChangedEventArgs)
            If e.Action = NotifyCollectionChangedAction.Add Then
                For Each spike In e.NewItems
                    ' Add VMs for each new spike added to backing spikes collection
                    Spikes.Add(New Movements.SpikeVM(DirectCast(spike, Spikes.Spike), BackingMotorGroup.Position, BackingMotorGroup))
                Next
            End If

            If e.Action = NotifyCollectionChangedAction.Remove Then
                ' Remove VMs for each spike removed from backing spikes collection
                Dim spikesToRemove = Spikes.Where(Function(spike) e.OldItems.Contains(spike.BackingSpike))
                For Each spike In spikesToRemove.ToList()
                    Spikes.Remove(spike)
                Next
            End If

            ' A Reset clears every SpikeVM but does not rebuild them from the backing collection.
            If e.Action = NotifyCollectionChangedAction.Reset Then
                Spikes.Clear()
            End If
        End Sub
#End Region

    End Class

End Namespace
