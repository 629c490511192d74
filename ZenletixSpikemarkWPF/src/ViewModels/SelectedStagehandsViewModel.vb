' Presents the stagehands chosen through an IStagehandSelectionManager as one editable set, for
' editing several at once. Each property reads one value from every selected item and collapses
' them into a single shared value, or into VARIES_TEXT or Nothing when they disagree; its setter
' writes one value back to the items. Motor values are gathered from each MotorVM plus every child
' motor of each MotorGroupVM, then passed by name to reflection helpers that read or write that
' property on each object. The constructor subscribes to the selection's CollectionChanged, and
' each change raises a blanket property-changed notification so bound views query every getter
' again.
Imports System.Collections.ObjectModel
Imports Zenletix.SpikemarkCore
Imports Zenletix.SpikemarkCore.Auth.Aspects
Imports Zenletix.SpikemarkCore.Persistence.V2.Models
Imports Zenletix.SpikemarkWPF.Models
Imports Zenletix.SpikemarkWPF.ViewModels.Stagehands
Imports Zenletix.DataStructures

Namespace ViewModels
    Partial Public Class SelectedStagehandsViewModel
        Inherits BaseViewModel

        ''' <summary>
        ''' Shown in place of a value when the selected items disagree. GetStringValue returns it
        ''' directly; the numeric getters return it when their helper yields Nothing.
        ''' </summary>
        Public Const VARIES_TEXT As String = "(varies)"
        Private Const MANUAL_SPEED_UPDATE_INTERVAL As Integer = 100
        ''' <summary>
        ''' Load-cell message used when nothing is selected, or when the selected load cells are not
        ''' all attached.
        ''' </summary>
        Private Const IDK_GUY As String = "¯\_(ツ)_/¯"

        Private _speedWatchdogTimer As Threading.Timer
        Private _movingOnManual As Boolean = False
        Private _manualSpeed As Integer = 128
        Private _cueLst As MovementCollection
        Private _oldCue As OldCue
        Private _selectionManager As IStagehandSelectionManager

        Private _commonSpikes As List(Of AggregateSpike) = New List(Of AggregateSpike)

        Private _CommonTags As New DataStructures.UniqueObservableList(Of Tag(Of StagehandVM))

        ''' <summary>
        ''' Passes False to the base constructor, then hooks the selection's CollectionChanged so
        ''' that adding or removing stagehands later refreshes every bound property through
        ''' HandleSelectedStagehandsCollectionChanged.
        ''' </summary>
        Public Sub New(selectionManager As IStagehandSelectionManager)
            MyBase.New(False)
            _cueLst = New MovementCollection()
            _selectionManager = selectionManager
            AddHandler _selectionManager.SelectedStagehands.CollectionChanged, AddressOf HandleSelectedStagehandsCollectionChanged
        End Sub

        ''' <summary>
        ''' Every getter and setter below reads this collection each time it runs, so each call
        ''' reflects the selection as it stands then.
        ''' </summary>
        Public ReadOnly Property SelectedStagehands As ObservableCollection(Of StagehandVM)
            Get
                Return _selectionManager.SelectedStagehands
            End Get
        End Property

        Public Property Name As String
            Get
                ' An empty selection shows an empty name. Otherwise the first name wins only if
                ' all match; names A, A, B give VARIES_TEXT.
                If SelectedStagehands.Any = False Then
                    Return ""
                End If
                Dim value As String = SelectedStagehands.First.Name
                If SelectedStagehands.All(Function(x) x.Name = value) Then
                    Return value
                Else
                    Return VARIES_TEXT
                End If
            End Get
            <AuthorizationAspect(PermissionName:="Stagehand Name")> Set(ByVal value As String)
                ' With nothing selected the value is dropped and no change is raised.
                If SelectedStagehands.Count <> 0 Then
                    For Each stagehand In SelectedStagehands
                        stagehand.Name = value
                    Next
                    NotifyPropertyChanged("Name")
                End If
            End Set
        End Property

        ''' <summary>
        ''' Nullable so a three-state control can show a mixed selection: True when all are active,
        ''' False when none are or nothing is selected, Nothing when they differ.
        ''' </summary>
        Public Property Active As Boolean?
            Get
                If SelectedStagehands.Any = False Then
                    Return False
                End If
                If SelectedStagehands.All(Function(vm) vm.BackingStagehand.Active = True) Then
                    Return True
                ElseIf SelectedStagehands.All(Function(vm) vm.BackingStagehand.Active = False) Then
                    Return False
                Else
                    Return Nothing
                End If
            End Get
            <AuthorizationAspect(PermissionName:="Stagehand Active")> Set(ByVal value As Boolean?)
                ' Nothing, which the getter yields for a mixed selection, is ignored, so writing
                ' the indeterminate state back leaves every stagehand as it was.
                If SelectedStagehands.Count <> 0 AndAlso value.HasValue Then
                    For Each stagehand In SelectedStagehands
                        stagehand.BackingStagehand.Active = value.Value
                    Next
                    NotifyPropertyChanged("Active")
                End If
            End Set
        End Property


        Public ReadOnly Property ConnectionStatus As String
            Get
                ' One item shows its own status. Several show a status only when each matches the
                ' first item's, else VARIES_TEXT.
                If SelectedStagehands.Count = 0 Then
                    Return ""
                ElseIf SelectedStagehands.Count = 1 Then
                    Return ConnectionStateToString(SelectedStagehands.First.BackingStagehand.Connection.Status)
                Else
                    Dim status = SelectedStagehands.First.BackingStagehand.Connection.Status
                    If SelectedStagehands.Any(Function(s) s.BackingStagehand.Connection.Status <> status) Then
                        Return VARIES_TEXT
                    Else
                        Return ConnectionStateToString(status)
                    End If
                End If
            End Get
        End Property

        ''' <summary>
        ''' Maps each listed state to lowercase text; any other value gives an empty string.
        ''' </summary>
        Private Function ConnectionStateToString(state As ConnectionState) As String
            Select Case state
                Case ConnectionState.Connected
                    Return "connected"
                Case ConnectionState.Connecting
                    Return "connecting"
                Case ConnectionState.Disconnected
                    Return "disconnected"
                Case ConnectionState.Errors
                    Return "errors"
                Case Else
                    Return ""
            End Select
        End Function

        Public Property IPAddress As String
            Get
                ' Collects each selected item's connection. GetStringValue then reads Address by
                ' reflection and returns the empty default when nothing is selected.
                Dim addys As List(Of IConnection) = SelectedStagehands.[Select](Function(stagehandVm) stagehandVm.BackingStagehand.Connection).ToList()

                Return GetStringValue("Address", GetType(IConnection), addys, addys.Count, "")
            End Get
            <AuthorizationAspect(PermissionName:="IP Address")> Set(ByVal value As String)
                ' The address can only be edited with exactly one item selected; with several, the
                ' value is dropped and no change is raised.
                If SelectedStagehands.Count = 1 Then
                    SelectedStagehands.First.BackingStagehand.Connection.Address = value
                    NotifyPropertyChanged("IPAddress")
                End If
            End Set
        End Property

        Public Property AutoRepair As Boolean?
            Get
                ' Reads IsAutoReconnect from each connection; an empty selection shows False, and
                ' mixed values give Nothing.
                Dim values = SelectedStagehands.Select(Function(stagehandVm) stagehandVm.BackingStagehand.Connection).ToList()

                Return GetBooleanValue("IsAutoReconnect", GetType(IConnection), values, values.Count, False)
            End Get
            <AuthorizationAspect(PermissionName:="Auto Reconnect")> Set(ByVal value As Boolean?)
                If SelectedStagehands.Count <> 0 Then
                    For Each stagehand In SelectedStagehands
                        stagehand.BackingStagehand.Connection.IsAutoReconnect = value.Value
                    Next
                    NotifyPropertyChanged("AutoRepair")
                End If
            End Set
        End Property

        Public ReadOnly Property CurrentPosition As String
            Get
                If SelectedStagehands.Count = 0 Then
                    Return Nothing
                End If
                ' Only directly selected motors count here; group members are not added, unlike
                ' the other motor values. A selection of groups alone leaves the list empty, so
                ' the default 0.0 is shown as "0.0".
                Dim values As List(Of Position) = SelectedStagehands.OfType(Of MotorVM)().Select(Function(motor) motor.BackingMotor.Position).ToList()

                ' Values within 0.001 of the first count as equal. For 12.3456 and 12.3462,
                ' 12.3456 is kept, and the format below renders it as "12.35".
                Dim dbl As Double? = GetDoubleValue("Value", GetType(Position), values, values.Count, 0.0, 0.001)


                If dbl.HasValue Then
                    Return String.Format("{0:###,###,##0.0#}", dbl)
                Else
                    Return VARIES_TEXT
                End If
            End Get
        End Property
        Public Property MaxFwdPosition As String
            Get
                If SelectedStagehands.Count = 0 Then
                    Return Nothing
                End If
                Dim positions = SelectedStagehands.OfType(Of MotorVM)().Select(Function(motor) motor.BackingMotor.Position).ToList

                ' SelectMany flattens each group into its member motors, so a group of three adds
                ' three positions to the comparison.
                Dim groupMemberPositions = SelectedStagehands.OfType(Of MotorGroupVM).SelectMany(Function(grp) grp.BackingMotorGroup.Motors, Function(grp, child) child.Position).ToList

                positions.AddRange(groupMemberPositions)

                Dim dbl As Double? = GetDoubleValue("MaxForward", GetType(Position), positions, positions.Count, 0.0, 0.001)


                If dbl.HasValue Then
                    Return String.Format("{0:###,###,##0.##}", dbl)
                Else
                    Return VARIES_TEXT
                End If
            End Get
            <AuthorizationAspect(PermissionName:="Max Fwd Position")> Set(ByVal value As String)
                ' Gathers the same set the getter reads, direct motors plus group members, so one
                ' edit reaches every motor behind the selection.
                Dim motors = SelectedStagehands.OfType(Of MotorVM).Select(Function(motor) motor.BackingMotor.Position).ToList()
                Dim groups = SelectedStagehands.OfType(Of MotorGroupVM).SelectMany(Function(grp) grp.BackingMotorGroup.Motors, Function(grp, child) child.Position).ToList
                motors.AddRange(groups)
                ' Text that does not parse as a number changes nothing, but both changes below are
                ' still raised.
                SetDoubleValue("MaxForward", GetType(Position), motors, motors.Count, value)

                NotifyPropertyChanged("MaxFwdPosition")
                ' Also raises a change for SelectedLowestMaxForward, so bindings to it query it
                ' again.
                NotifyPropertyChanged("SelectedLowestMaxForward")
            End Set
        End Property


#Region " Properties "

    Public Property MaxSpeed As String
        Get
            ' Speeds come from direct motors and from every member of each selected group. With
            ' tolerance 0.001, values 45.678 and 45.6785 agree and show as "45.68".
            If SelectedStagehands.Count = 0 Then Return Nothing
            Dim lst As New List(Of Speed)
            lst.AddRange(From motor As MotorVM In SelectedStagehands.OfType(Of MotorVM)
                Select motor.BackingMotor.Speed)
            lst.AddRange(From grp As MotorGroupVM In SelectedStagehands.OfType(Of MotorGroupVM)
                From child As Motor In grp.BackingMotorGroup.Motors
                Select child.Speed)
            Dim val As Double? = Me.GetDoubleValue("Max", GetType(Speed), lst, lst.Count, 0, 1E-03)
            Return If(val Is Nothing, VARIES_TEXT, String.Format("{0:##0.##}", val))
        End Get
        <AuthorizationAspect(PermissionName:="Max Speed")>
        Set(value As String)
            Dim newMax As Double
            ' Parsed here as well as in SetDoubleValue, because the group loop below needs the
            ' number itself.
            If Double.TryParse(value, newMax) Then
                Dim lst As List(Of Speed) = (From motor As MotorVM In SelectedStagehands.OfType(Of MotorVM)
                    Select motor.BackingMotor.Speed).ToList
                Dim grps As List(Of MotorGroupVM) = (From grp As MotorGroupVM In SelectedStagehands.OfType(Of MotorGroupVM)
                    Select grp).ToList
                ' Direct motors get the value through reflection on Speed.Max.
                Me.SetDoubleValue("Max", GetType(Speed), lst, lst.Count, value)
                For Each grp As MotorGroupVM In grps
                    ' Each group's backing object is cast to Motor and its own Speed.Max is set.
                    ' The cast throws InvalidCastException if that object is not a Motor.
                    DirectCast(grp.BackingMotorGroup, Motor).Speed.Max = newMax
                Next
                NotifyPropertyChanged("MaxSpeed")
                ' Also raises a change for SelectedSlowestMaxSpeed so bindings to it query it
                ' again.
                NotifyPropertyChanged("SelectedSlowestMaxSpeed")
            End If
        End Set
    End Property

    Public Property DefaultSpeed As String
        Get
            ' Same gathering as MaxSpeed, comparing DefaultValue within 0.001 of the first speed.
            If SelectedStagehands.Count = 0 Then Return Nothing
            Dim lst As New List(Of Speed)
            lst.AddRange(From motor As MotorVM In SelectedStagehands.OfType(Of MotorVM)
                Select motor.BackingMotor.Speed)
            lst.AddRange(From grp As MotorGroupVM In SelectedStagehands.OfType(Of MotorGroupVM)
                From child As Motor In grp.BackingMotorGroup.Motors
                Select child.Speed)
            Dim val As Double? = Me.GetDoubleValue("DefaultValue", GetType(Speed), lst, lst.Count, 0, 1E-03)
            Return If(val Is Nothing, VARIES_TEXT, String.Format("{0:##0.##}", val))
        End Get
        <AuthorizationAspect(PermissionName:="Default Speed")>
        Set(value As String)
            Dim newSpeed As Double
            ' Direct motors are written by reflection; each group's backing object, cast to Motor,
            ' gets the number on its own Speed.
            If Double.TryParse(value, newSpeed) Then
                Dim lst As List(Of Speed) = (From motor As MotorVM In SelectedStagehands.OfType(Of MotorVM)
                    Select motor.BackingMotor.Speed).ToList
                Dim grps As List(Of MotorGroupVM) = (From grp As MotorGroupVM In SelectedStagehands.OfType(Of MotorGroupVM)
                    Select grp).ToList
                Me.SetDoubleValue("DefaultValue", GetType(Speed), lst, lst.Count, value)
                For Each grp As MotorGroupVM In grps
                    DirectCast(grp.BackingMotorGroup, Motor).Speed.DefaultValue = newSpeed
                Next
                NotifyPropertyChanged("DefaultSpeed")
            End If
        End Set
    End Property

    Public Property DefaultAccel As String
        Get
            ' Same gathering as MaxSpeed, comparing DefaultAccel within 0.001 of the first speed.
            If SelectedStagehands.Count = 0 Then Return Nothing
            Dim lst As New List(Of Speed)
            lst.AddRange(From motor As MotorVM In SelectedStagehands.OfType(Of MotorVM)
                Select motor.BackingMotor.Speed)
            lst.AddRange(From grp As MotorGroupVM In SelectedStagehands.OfType(Of MotorGroupVM)
                From child As Motor In grp.BackingMotorGroup.Motors
                Select child.Speed)
            Dim val As Double? = Me.GetDoubleValue("DefaultAccel", GetType(Speed), lst, lst.Count, 0, 1E-03)
            Return If(val Is Nothing, VARIES_TEXT, String.Format("{0:##0.##}", val))
        End Get
        <AuthorizationAspect(PermissionName:="Default Accel")>
        Set(value As String)
            Dim newAccel As Double
            ' Same pattern as DefaultSpeed, writing DefaultAccel.
            If Double.TryParse(value, newAccel) Then
                Dim lst As List(Of Speed) = (From motor As MotorVM In SelectedStagehands.OfType(Of MotorVM)
                    Select motor.BackingMotor.Speed).ToList
                Dim grps As List(Of MotorGroupVM) = (From grp As MotorGroupVM In SelectedStagehands.OfType(Of MotorGroupVM)
                    Select grp).ToList
                Me.SetDoubleValue("DefaultAccel", GetType(Speed), lst, lst.Count, value)
                For Each grp As MotorGroupVM In grps
                    DirectCast(grp.BackingMotorGroup, Motor).Speed.DefaultAccel = newAccel
                Next
                NotifyPropertyChanged("DefaultAccel")
            End If
        End Set
    End Property
#End Region


    Public Property MaxJog As String
      Get
        If SelectedStagehands.Count = 0 Then
          Return Nothing
        End If
        ' Jog limits are whole percentages compared exactly, so 50 and 51 already give
        ' VARIES_TEXT.
        Dim speeds = SelectedStagehands.OfType(Of MotorVM)() _
                     .Select(Function(motor) motor.BackingMotor.Speed) _
                     .ToList()
        speeds.AddRange(
          SelectedStagehands.OfType(Of MotorGroupVM)() _
            .SelectMany(
              Function(grp) grp.BackingMotorGroup.Motors,
              Function(grp, child) child.Speed
            ).ToList())
        ' NameOf keeps the reflected property name in step with a rename of the Speed member.
        Dim jogValue = Me.GetIntegerValue(
          NameOf(SpikemarkCore.Speed.MaxJoggingPercentage),
          GetType(SpikemarkCore.Speed),
          speeds,
          speeds.Count,
          0)
        Return If(jogValue.HasValue, String.Format("{0}", jogValue), VARIES_TEXT)
      End Get
      <AuthorizationAspect(PermissionName:="Max Jog Percent")>
      Set(value As String)
        Dim new_value As Integer
        ' Text that is no whole number, such as "2.5", changes nothing and raises no change.
        If Integer.TryParse(value, new_value) Then
          Dim speeds = SelectedStagehands.OfType(Of MotorVM)().Select(Function(mot) mot.BackingMotor.Speed).ToList()
          Dim groups = SelectedStagehands.OfType(Of MotorGroupVM)().Select(Function(grp) grp).ToList()
          ' Direct motors get the value through reflection, then each group's backing object is
          ' cast to Motor and written directly.
          Me.SetIntegerValue("MaxJoggingPercentage", GetType(SpikemarkCore.Speed), speeds, speeds.Count, value)
          For Each group In groups
            DirectCast(group.BackingMotorGroup, SpikemarkCore.Motor).Speed.MaxJoggingPercentage = new_value
          Next
          Me.NotifyPropertyChanged(NameOf(MaxJog))
        End If
      End Set
    End Property

    Public Property MinJog As String
      Get
        ' Same gathering and exact comparison as MaxJog, on MinJoggingPercentage.
        If SelectedStagehands.Count = 0 Then
          Return Nothing
        End If
        Dim speeds = SelectedStagehands.OfType(Of MotorVM)() _
                     .Select(Function(motor) motor.BackingMotor.Speed) _
                     .ToList()
        speeds.AddRange(
          SelectedStagehands.OfType(Of MotorGroupVM)() _
            .SelectMany(
              Function(grp) grp.BackingMotorGroup.Motors,
              Function(grp, child) child.Speed
            ).ToList())
        Dim jogValue = Me.GetIntegerValue(
          NameOf(SpikemarkCore.Speed.MinJoggingPercentage),
          GetType(SpikemarkCore.Speed),
          speeds,
          speeds.Count,
          0)
        Return If(jogValue.HasValue, String.Format("{0}", jogValue), VARIES_TEXT)
      End Get
      <AuthorizationAspect(PermissionName:="Min Jog Percent")>
      Set(value As String)
        Dim new_value As Integer
        ' Same write pattern as MaxJog: reflection for direct motors, a cast to Motor for each
        ' group's backing object.
        If Integer.TryParse(value, new_value) Then
          Dim speeds = SelectedStagehands.OfType(Of MotorVM)().Select(Function(mot) mot.BackingMotor.Speed).ToList()
          Dim groups = SelectedStagehands.OfType(Of MotorGroupVM)().Select(Function(grp) grp).ToList()
          Me.SetIntegerValue("MinJoggingPercentage", GetType(SpikemarkCore.Speed), speeds, speeds.Count, value)
          For Each group In groups
            DirectCast(group.BackingMotorGroup, SpikemarkCore.Motor).Speed.MinJoggingPercentage = new_value
          Next
          Me.NotifyPropertyChanged(NameOf(MinJog))
        End If
      End Set
    End Property

    Public ReadOnly Property LoadCellConnected As Windows.Visibility
      Get
        If SelectedStagehands.Count = 0 Then
          Return Windows.Visibility.Hidden
        End If
        ' Uses the load-cell view models; group members come from the group view model's Motors
        ' rather than from its backing group.
        Dim loadCells = SelectedStagehands.OfType(Of MotorVM)() _
                     .Select(Function(motor) motor.LoadCellVM) _
                     .ToList()
        loadCells.AddRange(
          SelectedStagehands.OfType(Of MotorGroupVM)() _
            .SelectMany(
              Function(grp) grp.Motors,
              Function(grp, child) child.LoadCellVM
            ).ToList())
        Dim attached = GetBooleanValue(
          "IsLoadCellAttached",
          GetType(LoadCellViewModel),
          loadCells,
          loadCells.Count,
          False)
        ' Visible only when every gathered load cell is attached. A mixed result (Nothing) and an
        ' empty list (default False) both hide the display.
        Return If(attached.GetValueOrDefault(), Windows.Visibility.Visible, Windows.Visibility.Hidden)
      End Get
    End Property

    Public ReadOnly Property LoadCellMessage As String
      Get
        If SelectedStagehands.Count = 0 Then
          Return IDK_GUY
        End If
        ' Gathers and compares exactly as LoadCellConnected does.
        Dim loadCells = SelectedStagehands.OfType(Of MotorVM)() _
                     .Select(Function(motor) motor.LoadCellVM) _
                     .ToList()
        loadCells.AddRange(
          SelectedStagehands.OfType(Of MotorGroupVM)() _
            .SelectMany(
              Function(grp) grp.Motors,
              Function(grp, child) child.LoadCellVM
            ).ToList())
        Dim attached = GetBooleanValue(
          "IsLoadCellAttached",
          GetType(LoadCellViewModel),
          loadCells,
          loadCells.Count,
          False)
        ' An empty message when every load cell is attached; otherwise IDK_GUY is shown, including
        ' for a mixed selection.
        Return If(attached.GetValueOrDefault(), String.Empty, IDK_GUY)
      End Get
    End Property

    Public ReadOnly Property LoadValue As String
      Get
        If SelectedStagehands.Count = 0 Then
          Return Nothing
        End If
        ' Reads the backing LoadCell objects of direct motors and of every group member.
        Dim loadCells = SelectedStagehands.OfType(Of MotorVM)() _
                     .Select(Function(motor) motor.BackingMotor.LoadCell) _
                     .ToList()
        loadCells.AddRange(
          SelectedStagehands.OfType(Of MotorGroupVM)() _
            .SelectMany(
              Function(grp) grp.BackingMotorGroup.Motors,
              Function(grp, child) child.LoadCell
            ).ToList())
        ' Readings within 50 of the first count as one value. For 1020 and 1060, 1020 is shown;
        ' for 1020 and 1080, VARIES_TEXT.
        Dim load = GetDoubleValue(
          NameOf(SpikemarkCore.LoadCell.ScaledValue),
          GetType(SpikemarkCore.LoadCell),
          loadCells,
          loadCells.Count,
          0.0,
          50.0)
        ' The ±50 suffix appears only when several readings were merged; a group of two motors
        ' counts as two.
        Dim tolerance = If(loadCells.Count > 1, " ±50", "")
        Return If(load.HasValue, String.Format("{0:##0.##}{1}", load, tolerance), VARIES_TEXT)
      End Get
    End Property


#Region " Value helpers "

        ''' <summary>
        ''' Every property this view model shows reads the selection, so a change of the selection
        ''' refreshes them all.
        ''' </summary>
        Private Sub HandleSelectedStagehandsCollectionChanged(sender As Object, e As Specialized.NotifyCollectionChangedEventArgs)
            ' Relies on WPF treating an empty property name in PropertyChanged as a change to
            ' every property of the object.
            NotifyPropertyChanged(String.Empty)
        End Sub

        ''' <summary>
        ''' Reads the property propertyName of type itemType from the first count items.
        ''' </summary>
        Private Shared Function GetValues(propertyName As String, itemType As Type, items As IList, count As Integer) As List(Of Object)
            ' The property is looked up on itemType rather than on each item's own type, so every
            ' item must be that type or derive from it. Only the first count entries are read, and
            ' a count larger than the list makes the indexer throw.
            Dim prop As Reflection.PropertyInfo = itemType.GetProperty(propertyName)
            Dim values As New List(Of Object)
            For i As Integer = 0 To count - 1
                values.Add(prop.GetValue(items(i), Nothing))
            Next
            Return values
        End Function

        ''' <summary>
        ''' The value all items share, VARIES_TEXT when they differ, or defaultValue when there are
        ''' none.
        ''' </summary>
        Private Function GetStringValue(propertyName As String, itemType As Type, items As IList, count As Integer, defaultValue As String) As String
            Dim values As List(Of Object) = GetValues(propertyName, itemType, items, count)
            If values.Count = 0 Then Return defaultValue
            ' Converting with CStr and comparing with VB's = treats Nothing and an empty string as
            ' equal, so such values do not show as varying.
            Dim first As String = CStr(values(0))
            If values.All(Function(v) CStr(v) = first) Then Return first
            Return VARIES_TEXT
        End Function

        ''' <summary>
        ''' The value all items share, Nothing when they differ, or defaultValue when there are none.
        ''' </summary>
        Private Function GetBooleanValue(propertyName As String, itemType As Type, items As IList, count As Integer, defaultValue As Boolean) As Boolean?
            Dim values As List(Of Object) = GetValues(propertyName, itemType, items, count)
            If values.Count = 0 Then Return defaultValue
            ' CBool converts each boxed value, so the property read must convert to Boolean.
            Dim first As Boolean = CBool(values(0))
            If values.All(Function(v) CBool(v) = first) Then Return first
            ' Because the return type is nullable, Nothing yields an empty Boolean?, which callers
            ' turn into VARIES_TEXT or a hidden state.
            Return Nothing
        End Function

        ''' <summary>
        ''' The value all items share, Nothing when they differ, or defaultValue when there are none.
        ''' </summary>
        Private Function GetIntegerValue(propertyName As String, itemType As Type, items As IList, count As Integer, defaultValue As Integer) As Integer?
            Dim values As List(Of Object) = GetValues(propertyName, itemType, items, count)
            If values.Count = 0 Then Return defaultValue
            ' CInt converts each boxed value; exact equality means any difference at all counts as
            ' varying.
            Dim first As Integer = CInt(values(0))
            If values.All(Function(v) CInt(v) = first) Then Return first
            Return Nothing
        End Function

        ''' <summary>
        ''' The first item's value when every item lies within tolerance of it, Nothing when they
        ''' differ more, or defaultValue when there are none.
        ''' </summary>
        Private Function GetDoubleValue(propertyName As String, itemType As Type, items As IList, count As Integer, defaultValue As Double, tolerance As Double) As Double?
            Dim values As List(Of Object) = GetValues(propertyName, itemType, items, count)
            If values.Count = 0 Then Return defaultValue
            Dim first As Double = CDbl(values(0))
            ' Each value is compared to the first, not to every other. With tolerance 0.001, the
            ' values 0, 0.0008 and -0.0008 all pass and 0 is returned, though the outer two differ
            ' by 0.0016.
            If values.All(Function(v) Math.Abs(CDbl(v) - first) <= tolerance) Then Return first
            Return Nothing
        End Function

        ''' <summary>
        ''' Writes value to the property of the first count items. Text that is no number is
        ''' ignored.
        ''' </summary>
        Private Sub SetDoubleValue(propertyName As String, itemType As Type, items As IList, count As Integer, value As String)
            Dim newValue As Double
            ' Double.TryParse follows the current culture, so the decimal and group separators it
            ' accepts depend on the user's settings.
            If Not Double.TryParse(value, newValue) Then Return
            Dim prop As Reflection.PropertyInfo = itemType.GetProperty(propertyName)
            For i As Integer = 0 To count - 1
                ' The boxed Double must match the property's type, or SetValue throws; every item
                ' is written in list order, with no rollback if one throws.
                prop.SetValue(items(i), newValue, Nothing)
            Next
        End Sub

        ''' <summary>
        ''' Writes value to the property of the first count items. Text that is no whole number is
        ''' ignored.
        ''' </summary>
        Private Sub SetIntegerValue(propertyName As String, itemType As Type, items As IList, count As Integer, value As String)
            Dim newValue As Integer
            ' Integer.TryParse rejects fractions and values outside the Int32 range, so such text
            ' writes nothing.
            If Not Integer.TryParse(value, newValue) Then Return
            Dim prop As Reflection.PropertyInfo = itemType.GetProperty(propertyName)
            For i As Integer = 0 To count - 1
                ' The boxed Integer must match the property's type; the items are written one by
                ' one, and an earlier write stays if a later one throws.
                prop.SetValue(items(i), newValue, Nothing)
            Next
        End Sub

#End Region

    End Class
End Namespace
