' Shared lookup tables that turn a state object into the brush used to colour its status icon,
' keyed by the object's runtime Type, so callers look up GetType() of the current state rather
' than a name or enum value. There is one table each for motors, effects, OSC messengers, UDP
' messengers and Modbus effects. All brushes come from Application.Current.FindResource while the
' shared fields are initialised, so the application object and its merged resources must already
' exist. A missing key then throws, and because this happens inside the type initializer, the
' whole class becomes unusable.
Imports System.Windows
Imports System.Windows.Media
Namespace Resources
''' <summary>
''' The class holds only Shared ReadOnly fields. The field references are read-only, but the
''' dictionaries themselves can still be changed by any caller. Each FindResource result is an
''' Object and is converted to Brush at run time, so a resource of any other type fails during
''' initialisation.
''' </summary>
Public Class StagehandBrushes
    ''' <summary>
    ''' Motor states map many-to-one onto brushes. Group, percent and velocity jogging, plus
    ''' MoveToPosition, all share MotorManualFwd, MotorManualRev or MotorManualStopped by direction.
    ''' Each RunningXWithAnotherMovementLoaded state reuses the brush of its plain running state, so
    ''' loading a second movement does not change the icon colour. The From initializer calls Add
    ''' for each pair, so listing a state type twice throws while the class is initialising. A state
    ''' type left out of the table is simply absent, and indexing with it raises
    ''' KeyNotFoundException.
    ''' </summary>
    Public Shared ReadOnly MotorStateIcons As Dictionary(Of Type, Brush) = New Dictionary(Of Type, Brush) From {
               {GetType(SpikemarkCore.MotorStates.Disconnected), Application.Current.FindResource("StagehandDisconnected")},
               {GetType(SpikemarkCore.MotorStates.Complete), Application.Current.FindResource("StagehandComplete")},
               {GetType(SpikemarkCore.MotorStates.EStop), Application.Current.FindResource("StagehandEStop")},
           {GetType(SpikemarkCore.MotorStates.FwdLimit), Application.Current.FindResource("MotorFwdLimit")},
           {GetType(SpikemarkCore.MotorStates.Idle), Application.Current.FindResource("StagehandIdle")},
           {GetType(SpikemarkCore.MotorStates.GroupJogForward), Application.Current.FindResource("MotorManualFwd")},
           {GetType(SpikemarkCore.MotorStates.GroupJogReverse), Application.Current.FindResource("MotorManualRev")},
           {GetType(SpikemarkCore.MotorStates.GroupJogStopped), Application.Current.FindResource("MotorManualStopped")},
           {GetType(SpikemarkCore.MotorStates.PercentJogForward), Application.Current.FindResource("MotorManualFwd")},
           {GetType(SpikemarkCore.MotorStates.PercentJogReverse), Application.Current.FindResource("MotorManualRev")},
           {GetType(SpikemarkCore.MotorStates.PercentJogStopped), Application.Current.FindResource("MotorManualStopped")},
           {GetType(SpikemarkCore.MotorStates.VelocityJogForward), Application.Current.FindResource("MotorManualFwd")},
           {GetType(SpikemarkCore.MotorStates.VelocityJogReverse), Application.Current.FindResource("MotorManualRev")},
           {GetType(SpikemarkCore.MotorStates.VelocityJogStopped), Application.Current.FindResource("MotorManualStopped")},
           {GetType(SpikemarkCore.MotorStates.PositionError), Application.Current.FindResource("MotorPositionError")},
           {GetType(SpikemarkCore.MotorStates.GroupError), Application.Current.FindResource("GroupFaultBrush")},
           {GetType(SpikemarkCore.MotorStates.RevLimit), Application.Current.FindResource("MotorRevLimit")},
           {GetType(SpikemarkCore.MotorStates.RunningFwdStrictTiming), Application.Current.FindResource("MotorFwdTimeMode")},
           {GetType(SpikemarkCore.MotorStates.RunningFwdTargetWindow), Application.Current.FindResource("MotorFwdTargetMode")},
           {GetType(SpikemarkCore.MotorStates.RunningRevStrictTiming), Application.Current.FindResource("MotorRevTimeMode")},
           {GetType(SpikemarkCore.MotorStates.RunningRevTargetWindow), Application.Current.FindResource("MotorRevTargetMode")},
           {GetType(SpikemarkCore.MotorStates.SoftStopping), Application.Current.FindResource("StagehandSoftStopping")},
           {GetType(SpikemarkCore.MotorStates.MovementLoaded), Application.Current.FindResource("StagehandMovementLoaded")},
           {GetType(SpikemarkCore.MotorStates.RunningFwdStrictTimingWithAnotherMovementLoaded), Application.Current.FindResource("MotorFwdTimeMode")},
           {GetType(SpikemarkCore.MotorStates.RunningFwdTargetWithAnotherMovementLoaded), Application.Current.FindResource("MotorFwdTargetMode")},
           {GetType(SpikemarkCore.MotorStates.RunningRevStrictTimingWithAnotherMovementLoaded), Application.Current.FindResource("MotorRevTimeMode")},
           {GetType(SpikemarkCore.MotorStates.RunningRevTargetWithAnotherMovementLoaded), Application.Current.FindResource("MotorRevTargetMode")},
           {GetType(SpikemarkCore.MotorStates.MoveToPositionFwd), Application.Current.FindResource("MotorManualFwd")},
           {GetType(SpikemarkCore.MotorStates.MoveToPositionRev), Application.Current.FindResource("MotorManualRev")},
           {GetType(SpikemarkCore.MotorStates.Inactive), Application.Current.FindResource("StagehandInactive")},
           {GetType(SpikemarkCore.MotorStates.BrakeFault), Application.Current.FindResource("BrakeFault")},
           {GetType(SpikemarkCore.MotorStates.ExternalFault), Application.Current.FindResource("ExternalFault")},
           {GetType(SpikemarkCore.MotorStates.DriveFault), Application.Current.FindResource("DriveFault")},
           {GetType(SpikemarkCore.MotorStates.UltimateLimit), Application.Current.FindResource("UltimateLimit")},
           {GetType(SpikemarkCore.MotorStates.XGroove), Application.Current.FindResource("XGroove")},
           {GetType(SpikemarkCore.MotorStates.Overweight), Application.Current.FindResource("Overweight")},
           {GetType(SpikemarkCore.MotorStates.Underweight), Application.Current.FindResource("Underweight")},
           {GetType(SpikemarkCore.MotorStates.LoadCellMismatchAbort), Application.Current.FindResource("LoadCellMismatch")},
           {GetType(SpikemarkCore.MotorStates.FwdInterlock), Application.Current.FindResource("ForwardInterlock")},
           {GetType(SpikemarkCore.MotorStates.RevInterlock), Application.Current.FindResource("ReverseInterlock")},
           {GetType(SpikemarkCore.MotorStates.AllStopInterlock), Application.Current.FindResource("AllStopInterlock")}
       }

    ''' <summary>
    ''' Effect states reuse the shared Stagehand brushes for the lifecycle states Disconnected,
    ''' Complete, Idle, SoftStopping, MovementLoaded and Inactive. Only ManualOutput, Running and
    ''' Faulted get effect-specific brushes. EStopped maps to the same StagehandEStop brush that
    ''' motors use for EStop.
    ''' </summary>
    Public Shared ReadOnly FxStateIcons As Dictionary(Of Type, Brush) = New Dictionary(Of Type, Brush) From {
            {GetType(SpikemarkCore.FxStates.Disconnected), Application.Current.FindResource("StagehandDisconnected")},
            {GetType(SpikemarkCore.FxStates.Complete), Application.Current.FindResource("StagehandComplete")},
            {GetType(SpikemarkCore.FxStates.EStopped), Application.Current.FindResource("StagehandEStop")},
            {GetType(SpikemarkCore.FxStates.Idle), Application.Current.FindResource("StagehandIdle")},
            {GetType(SpikemarkCore.FxStates.SoftStopping), Application.Current.FindResource("StagehandSoftStopping")},
            {GetType(SpikemarkCore.FxStates.MovementLoaded), Application.Current.FindResource("StagehandMovementLoaded")},
            {GetType(SpikemarkCore.FxStates.ManualOutput), Application.Current.FindResource("FxManual")},
            {GetType(SpikemarkCore.FxStates.Running), Application.Current.FindResource("FxRunning")},
            {GetType(SpikemarkCore.FxStates.Faulted), Application.Current.FindResource("FxFaulted")},
            {GetType(SpikemarkCore.FxStates.Inactive), Application.Current.FindResource("StagehandInactive")}
        }

    ''' <summary>
    ''' OSC messenger states cover only the lifecycle states, with no disconnected or fault entry. A
    ''' messenger reporting any other state type will not be found here. Running borrows the
    ''' effects' FxRunning brush.
    ''' </summary>
    Public Shared ReadOnly OscStateIcons As Dictionary(Of Type, Brush) = New Dictionary(Of Type, Brush) From {
            {GetType(SpikemarkCore.OSCMessengerStates.Complete), Application.Current.FindResource("StagehandComplete")},
            {GetType(SpikemarkCore.OSCMessengerStates.Idle), Application.Current.FindResource("StagehandIdle")},
            {GetType(SpikemarkCore.OSCMessengerStates.MovementLoaded), Application.Current.FindResource("StagehandMovementLoaded")},
            {GetType(SpikemarkCore.OSCMessengerStates.Inactive), Application.Current.FindResource("StagehandInactive")},
            {GetType(SpikemarkCore.OSCMessengerStates.Running), Application.Current.FindResource("FxRunning")}
        }
    ''' <summary>
    ''' Uses the same five entries and brushes as the OSC table, but the keys are the
    ''' MessengerStates types, so the two tables cannot be used interchangeably.
    ''' </summary>
    Public Shared ReadOnly UdpStateIcons As Dictionary(Of Type, Brush) = New Dictionary(Of Type, Brush) From {
          {GetType(SpikemarkCore.MessengerStates.Complete), Application.Current.FindResource("StagehandComplete")},
          {GetType(SpikemarkCore.MessengerStates.Idle), Application.Current.FindResource("StagehandIdle")},
          {GetType(SpikemarkCore.MessengerStates.MovementLoaded), Application.Current.FindResource("StagehandMovementLoaded")},
          {GetType(SpikemarkCore.MessengerStates.Inactive), Application.Current.FindResource("StagehandInactive")},
          {GetType(SpikemarkCore.MessengerStates.Running), Application.Current.FindResource("FxRunning")}
      }
    ''' <summary>
    ''' Modbus effect states add Disconnected and Faulted to the messenger set, using
    ''' StagehandDisconnected and the effects' FxFaulted brush.
    ''' </summary>
    Public Shared ReadOnly ModbusStateIcons As Dictionary(Of Type, Brush) = New Dictionary(Of Type, Brush) From {
        {GetType(SpikemarkCore.ModbusEffectStates.Complete), Application.Current.FindResource("StagehandComplete")},
        {GetType(SpikemarkCore.ModbusEffectStates.Disconnected), Application.Current.FindResource("StagehandDisconnected")},
        {GetType(SpikemarkCore.ModbusEffectStates.Faulted), Application.Current.FindResource("FxFaulted")},
        {GetType(SpikemarkCore.ModbusEffectStates.Idle), Application.Current.FindResource("StagehandIdle")},
        {GetType(SpikemarkCore.ModbusEffectStates.Inactive), Application.Current.FindResource("StagehandInactive")},
        {GetType(SpikemarkCore.ModbusEffectStates.MovementLoaded), Application.Current.FindResource("StagehandMovementLoaded")},
        {GetType(SpikemarkCore.ModbusEffectStates.Running), Application.Current.FindResource("FxRunning")}
    }

End Class
End Namespace
