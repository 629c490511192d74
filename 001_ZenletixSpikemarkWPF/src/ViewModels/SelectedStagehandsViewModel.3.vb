Imports Zenletix.SpikemarkCore.Auth.Aspects
Imports Zenletix.SpikemarkWPF.ViewModels.Stagehands

Namespace ViewModels
  Partial Public Class SelectedStagehandsViewModel
    Inherits BaseViewModel

    Public Property MaxJog As String
      Get
        ' An empty selection shows a blank field rather than "(varies)".
        If SelectedStagehands.Count = 0 Then
          Return Nothing
        End If
        Dim speeds = SelectedStagehands.OfType(Of MotorVM)() _
                     .Select(Function(motor) motor.BackingMotor.Speed) _
                     .ToList()
        ' A group contributes the speed of each child motor, so it is compared member by member.
        speeds.AddRange(
          SelectedStagehands.OfType(Of MotorGroupVM)() _
            .SelectMany(
              Function(grp) grp.BackingMotorGroup.Motors,
              Function(grp, child) child.Speed
            ).ToList())
        Dim jogValue = Me.GetIntegerValue(
          NameOf(SpikemarkCore.Speed.MaxJoggingPercentage),
          GetType(SpikemarkCore.Speed),
          speeds,
          speeds.Count,
          0)
        ' A null result means the values differ across the selection.
        Return If(jogValue.HasValue, String.Format("{0}", jogValue), VARIES_TEXT)
      End Get
      <AuthorizationAspect(PermissionName:="Max Jog Percent")>
      Set(value As String)
        Dim new_value As Integer
        ' Text that is not an integer is ignored: nothing is written and no change is raised.
        If Integer.TryParse(value, new_value) Then
          Dim speeds = SelectedStagehands.OfType(Of MotorVM)().Select(Function(mot) mot.BackingMotor.Speed).ToList()
          Dim groups = SelectedStagehands.OfType(Of MotorGroupVM)().Select(Function(grp) grp).ToList()
          Me.SetIntegerValue("MaxJoggingPercentage", GetType(SpikemarkCore.Speed), speeds, speeds.Count, value)
          For Each group In groups
            DirectCast(group.BackingMotorGroup, SpikemarkCore.Motor).Speed.MaxJoggingPercentage = new_value
          Next
          ' Raised so the binding rereads the combined value after the write.
          Me.NotifyPropertyChanged(NameOf(MaxJog))
        End If
      End Set
    End Property

    Public Property MinJog As String
      Get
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
        Dim loadCells = SelectedStagehands.OfType(Of MotorVM)() _
                     .Select(Function(motor) motor.LoadCellVM) _
                     .ToList()
        ' Groups are read through their motor view models here because the attached flag lives on
        ' LoadCellViewModel.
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
        ' GetValueOrDefault turns a mixed result into False, so a partly attached selection is
        ' hidden.
        Return If(attached.GetValueOrDefault(), Windows.Visibility.Visible, Windows.Visibility.Hidden)
      End Get
    End Property

    Public ReadOnly Property LoadCellMessage As String
      Get
        If SelectedStagehands.Count = 0 Then
          Return IDK_GUY
        End If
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
        ' The message is cleared only when every load cell in the selection reports attached.
        Return If(attached.GetValueOrDefault(), String.Empty, IDK_GUY)
      End Get
    End Property

    Public ReadOnly Property LoadValue As String
      Get
        If SelectedStagehands.Count = 0 Then
          Return Nothing
        End If
        Dim loadCells = SelectedStagehands.OfType(Of MotorVM)() _
                     .Select(Function(motor) motor.BackingMotor.LoadCell) _
                     .ToList()
        loadCells.AddRange(
          SelectedStagehands.OfType(Of MotorGroupVM)() _
            .SelectMany(
              Function(grp) grp.BackingMotorGroup.Motors,
              Function(grp, child) child.LoadCell
            ).ToList())
        Dim load = GetDoubleValue(
          NameOf(SpikemarkCore.LoadCell.ScaledValue),
          GetType(SpikemarkCore.LoadCell),
          loadCells,
          loadCells.Count,
          0.0,
          50.0)
        ' The suffix appears only when more than one load cell is combined.
        Dim tolerance = If(loadCells.Count > 1, " ±50", "")
        ' With "##0.##", a load of 7 reads "7", and 12.5 across two cells reads "12.5 ±50".
        Return If(load.HasValue, String.Format("{0:##0.##}{1}", load, tolerance), VARIES_TEXT)
      End Get
    End Property

  End Class

End Namespace
