Imports System.Reflection

Namespace Auth.Permissions

    ''' <summary>
    ''' Holds one shared Permission instance per gated setting, editor, hardware action or menu
    ''' command. A field declared here but not also added to PermissionsCollection cannot be found
    ''' by path or by name. String-based HasPermission checks for it then return False for every
    ''' role without universal permissions.
    ''' </summary>
    Public Module SpikemarkPermissions

#Region "Editor Permissions"
        ''' <summary>
        ''' The first argument is the name that GetPermissionByName matches, and it need not equal
        ''' the field name, as "RunCue" for CueRun shows. Changing that string changes which name
        ''' lookups succeed.
        ''' </summary>
        Public ReadOnly AxisEditor As New Permission("Axis Editor", "")
        Public ReadOnly GoableEditor As New Permission("Goable Editor", "")
        ''' <summary>
        ''' Because the match is plain string equality, "Run Cue" with a space or "Cue Run" returns
        ''' Nothing. Only the exact string "RunCue" finds this permission.
        ''' </summary>
        Public ReadOnly CueRun As New Permission("RunCue", "")

#End Region

#Region "Global Permissions"
        ''' <summary>
        ''' This "IP Address" permission is separate from SpikemarkIPAddress in the menu region,
        ''' which is named "Spikemark IP Address". A name lookup for "IP Address" matches only this
        ''' one, because the whole string is compared, not a substring.
        ''' </summary>
        Public ReadOnly IPAddress As New Permission("IP Address", "")
        Public ReadOnly AutoReconnect As New Permission("Auto Reconnect", "")
        ''' <summary>
        ''' The name drops the "Connection" part of the field name. A lookup by "Connection Polling
        ''' Interval" returns Nothing, while "Polling Interval" succeeds.
        ''' </summary>
        Public ReadOnly ConnectionPollingInterval As New Permission("Polling Interval", "")
        Public ReadOnly PortNumber As New Permission("Port Number", "")
        ''' <summary>
        ''' This global timeout and ModbusUnitId further down sit in different regions but share the
        ''' one collection. Their names must differ, not only their fields.
        ''' </summary>
        Public ReadOnly ModbusTimeout As New Permission("Modbus Timeout", "")
#End Region

#Region "Stagehand Permissions"
        ''' <summary>
        ''' Several names differ from their fields, such as "Max Speed" for MotorMaxSpeed and "Axis
        ''' Type" for MotorAxisType. Trace name lookups by the string, not the field.
        ''' </summary>
        Public ReadOnly MaxFwdPosition As New Permission("Max Fwd Position", "")
        ''' <summary>
        ''' Fields in this region are listed in the collection initializer in the same order as they
        ''' are declared here. Keeping the two lists in step makes a field left out of the
        ''' collection easy to spot.
        ''' </summary>
        Public ReadOnly MinRevPosition As New Permission("Min Rev Position", "")
        Public ReadOnly PositionScale As New Permission("Position Scale", "")
        Public ReadOnly TargetTolerance As New Permission("Target Tolerance", "")
        Public ReadOnly MaxPositionError As New Permission("Max Position Error", "")
        Public ReadOnly PositionLagTime As New Permission("Position Lag Time", "")
        Public ReadOnly AbortOnPositionError As New Permission("Abort On Position Error", "")
        Public ReadOnly PositionUnits As New Permission("Position Units", "")
        Public ReadOnly ResetPosition As New Permission("Reset Position", "")
        Public ReadOnly MotorMaxSpeed As New Permission("Max Speed", "")
        Public ReadOnly DefaultSpeed As New Permission("Default Speed", "")
        Public ReadOnly DefaultAccel As New Permission("Default Accel", "")
        Public ReadOnly DefaultDecel As New Permission("Default Decel", "")
        Public ReadOnly MaxJogPercent As New Permission("Max Jog Percent", "")
        Public ReadOnly MinJogPercent As New Permission("Min Jog Percent", "")
        ''' <summary>
        ''' The name keeps "SLZ" with the same three capitals as the field, so a name lookup must
        ''' use it exactly as written.
        ''' </summary>
        Public ReadOnly ConfigureSLZParams As New Permission("Configure SLZ Params", "")
        ''' <summary>
        ''' PGain through ILimit each have their own field and their own collection entry. A name
        ''' lookup needs the space between the letter and the word, as in "P Gain" rather than
        ''' "PGain".
        ''' </summary>
        Public ReadOnly PGain As New Permission("P Gain", "")
        Public ReadOnly DGain As New Permission("D Gain", "")
        Public ReadOnly DSampling As New Permission("D Sampling", "")
        Public ReadOnly IGain As New Permission("I Gain", "")
        Public ReadOnly ILimit As New Permission("I Limit", "")
        Public ReadOnly WagonStyle As New Permission("Wagon Style", "")
        Public ReadOnly PeriaktosSides As New Permission("Periaktos Sides", "")
        Public ReadOnly WagonRotationClockwise As New Permission("Wagon Rotation Clockwise", "")
        ''' <summary>
        ''' The three size fields say "Wagons" in the plural, but their names say "Wagon Size". A
        ''' lookup for "Wagons Size X" therefore finds nothing.
        ''' </summary>
        Public ReadOnly WagonsSizeX As New Permission("Wagon Size X", "")
        Public ReadOnly WagonsSizeY As New Permission("Wagon Size Y", "")
        Public ReadOnly WagonsSizeZ As New Permission("Wagon Size Z", "")
        ''' <summary>
        ''' The origin and orientation fields use the singular "Wagon" in both the field and the
        ''' name, unlike the size fields just above.
        ''' </summary>
        Public ReadOnly WagonOriginX As New Permission("Wagon Origin X", "")
        Public ReadOnly WagonOriginY As New Permission("Wagon Origin Y", "")
        Public ReadOnly WagonOriginZ As New Permission("Wagon Origin Z", "")
        Public ReadOnly WagonOrientationX As New Permission("Wagon Orientation X", "")
        Public ReadOnly WagonOrientationY As New Permission("Wagon Orientation Y", "")
        Public ReadOnly WagonOrientationZ As New Permission("Wagon Orientation Z", "")
        Public ReadOnly StagehandName As New Permission("Stagehand Name", "")
        Public ReadOnly StagehandActive As New Permission("Stagehand Active", "")
        Public ReadOnly MotorAxisType As New Permission("Axis Type", "")
        ''' <summary>
        ''' This name drops "Motor" and adds "Version". Neither the field name nor a spaced form of
        ''' it matches; only "Selected Simulation Hardware Version" does.
        ''' </summary>
        Public ReadOnly MotorSelectedSimulationHardware As New Permission("Selected Simulation Hardware Version", "")
        Public ReadOnly SoftStopTime As New Permission("Soft Stop Time", "")
        ''' <summary>
        ''' MotorResetMethod keeps "Motor" in its name, while MotorMaxSpeed and MotorAxisType do
        ''' not. The field prefix is no guide to the lookup string.
        ''' </summary>
        Public ReadOnly MotorResetMethod As New Permission("Motor Reset Method", "")
        ''' <summary>
        ''' The name ends in "Mode", which the field name does not carry.
        ''' </summary>
        Public ReadOnly StrictTiming As New Permission("Strict Timing Mode", "")
        Public ReadOnly UpdateMotorFirmware As New Permission("Update Motor Firmware", "")
        Public ReadOnly ToggleLoadAlarms As New Permission("Toggle Load Alarms", "")
        ''' <summary>
        ''' The four inputs and four outputs are eight independent fields, each added by hand to
        ''' PermissionsCollection. A fifth input would need a new field here and a matching entry in
        ''' the initializer, or it could not be found by path or by name.
        ''' </summary>
        Public ReadOnly FxInput1Name As New Permission("Fx Input 1 Name", "")
        Public ReadOnly FxInput2Name As New Permission("Fx Input 2 Name", "")
        Public ReadOnly FxInput3Name As New Permission("Fx Input 3 Name", "")
        Public ReadOnly FxInput4Name As New Permission("Fx Input 4 Name", "")
        Public ReadOnly FxOutput1Name As New Permission("Fx Output 1 Name", "")
        Public ReadOnly FxOutput2Name As New Permission("Fx Output 2 Name", "")
        Public ReadOnly FxOutput3Name As New Permission("Fx Output 3 Name", "")
        Public ReadOnly FxOutput4Name As New Permission("Fx Output 4 Name", "")
        ''' <summary>
        ''' Under Visual Basic's default Option Compare Binary, the name comparison is
        ''' case-sensitive. A lookup for "Modbus Unit Id" would miss this "Modbus Unit ID" entry.
        ''' </summary>
        Public ReadOnly ModbusUnitId As New Permission("Modbus Unit ID", "")
#End Region

#Region "Group Permissions"
        ''' <summary>
        ''' Names here must stay distinct from every other name in this module. GetPermissionByName
        ''' returns only the first match in Dictionary enumeration order, which is not guaranteed,
        ''' so a duplicate name would resolve to either permission.
        ''' </summary>
        Public ReadOnly GroupMaxFwdPosition As New Permission("Group Max Forward Position", "")
        ''' <summary>
        ''' The group names spell out "Forward" and "Reverse" where the stagehand names use "Fwd"
        ''' and "Rev". Prefixing "Group " to "Min Rev Position" gives "Group Min Rev Position",
        ''' which matches nothing.
        ''' </summary>
        Public ReadOnly GroupMinRevPosition As New Permission("Group Min Reverse Position", "")
        Public ReadOnly GroupTargetTolerance As New Permission("Group Target Tolerance", "")
        ''' <summary>
        ''' The stagehand MotorMaxSpeed is named just "Max Speed", so the two speed limits differ
        ''' only by the "Group " prefix. Dropping that prefix in a lookup lands on the stagehand
        ''' permission instead.
        ''' </summary>
        Public ReadOnly GroupMaxSpeed As New Permission("Group Max Speed", "")
        Public ReadOnly GroupDefaultSpeed As New Permission("Group Default Speed", "")
        Public ReadOnly GroupDefaultAccel As New Permission("Group Default Accel", "")
        Public ReadOnly GroupDefaultDecel As New Permission("Group Default Decel", "")
        Public ReadOnly GroupMaxJogPercent As New Permission("Group Max Jog Percent", "")
        Public ReadOnly GroupMinJogPercent As New Permission("Group Min Jog Percent", "")
        ''' <summary>
        ''' The slow, fast and scheduled timeouts have no stagehand counterpart in this module; they
        ''' exist only at group level.
        ''' </summary>
        Public ReadOnly GroupSlowTimeout As New Permission("Group Slow Timeout", "")
        Public ReadOnly GroupFastTimeout As New Permission("Group Fast Timeout", "")
        Public ReadOnly GroupScheduledTimeout As New Permission("Group Scheduled Timeout", "")
        ''' <summary>
        ''' This name reorders the words and does not start with "Group ". It is the only name in
        ''' this region that a search for names beginning with "Group " would miss.
        ''' </summary>
        Public ReadOnly GroupAllowedToRunIndependentChildren As New Permission("Allow Independent Group Child Motion", "")
#End Region

#Region "Show/Hardware Permissions"
        ''' <summary>
        ''' "Readonly" here and in the following regions is the same keyword as "ReadOnly", because
        ''' Visual Basic keywords are case-insensitive. These fields behave like the ones above.
        ''' </summary>
        Public Readonly AcceptStagehandLoadCellConfig As New Permission("Accept Stagehand Load Cell Config", "")
        Public Readonly ResetLoadCellPeak As New Permission("Reset Load Cell Peak", "")
        Public Readonly ResetLoadCellMin As New Permission("Reset Load Cell Min", "")
        Public Readonly AcceptSpikemarkEncoderValues As New Permission("Accept Spikemark Encoder Values", "")
        Public Readonly AcceptStagehandEncoderValues As New Permission("Accept Stagehand Encoder Values", "")
        Public Readonly ClearEncoderOffset As New Permission("Clear Encoder Offset", "")
        Public Readonly LaunchAbsoluteEncoderConfig As New Permission("Launch Absolute Encoder Config", "")
        Public Readonly RedetectDrive As New Permission("Redetect Drive", "")
        Public Readonly LaunchDriveAutoTune As New Permission("Launch Drive Auto Tune", "")
#End Region

#Region "Tag Editor Permissions"
        ''' <summary>
        ''' #Region blocks only group the source and have no effect on lookup. These tag permissions
        ''' are found by path or by name exactly like the editor and menu ones.
        ''' </summary>
        Public Readonly UntagStagehand As New Permission("Untag Stagehand", "")
        Public Readonly TagStagehand As New Permission("Tag Stagehand", "")
        Public Readonly AddTag As New Permission("Add Tag", "")
        Public Readonly DeleteTag As New Permission("Delete Tag", "")
        Public Readonly EditTag As New Permission("Edit Tag", "")
        ''' <summary>
        ''' ImportStagehands sits in the tag region, but lookup uses only Path and Name, so its
        ''' placement changes nothing at run time.
        ''' </summary>
        Public Readonly ImportStagehands As New Permission("Import Stagehands", "")
#End Region

#Region "Menu Permissions"
        Public ReadOnly ExitSpikemark As New Permission("Exit Spikemark", "")
        Public ReadOnly Save As New Permission("Save", "")
        ''' <summary>
        ''' The field is SaveAs, but the name has a space. A name lookup for "SaveAs" returns
        ''' Nothing, while "Save As" succeeds.
        ''' </summary>
        Public ReadOnly SaveAs As New Permission("Save As", "")
        Public ReadOnly Open As New Permission("Open", "")
        Public ReadOnly NewShow As New Permission("New Show", "")
        ''' <summary>
        ''' "New From Show" and "New Show" are distinct full strings. Each name lookup finds only
        ''' its own permission, because matching is on the whole name.
        ''' </summary>
        Public ReadOnly NewFromShow As New Permission("New From Show", "")
        Public ReadOnly PlaybackColor As New Permission("Playback Color", "")
        Public ReadOnly LivePlaybackSpeed As New Permission("Live Playback Speed", "")
        Public ReadOnly DefaultCueColor As New Permission("Default Cue Color", "")
        Public ReadOnly DefaultShow As New Permission("Default Show", "")
        ''' <summary>
        ''' Although it shares "IP Address" with the global IPAddress permission, this is a distinct
        ''' entry. A lookup for "Spikemark IP Address" returns this one and never the global one.
        ''' </summary>
        Public ReadOnly SpikemarkIPAddress As New Permission("Spikemark IP Address", "")
        Public ReadOnly PlaybackStacking As New Permission("Playback Stacking", "")
        Public ReadOnly ResetPlaybackSpeed As New Permission("Reset Playback Speed", "")
        ''' <summary>
        ''' These names use "SS4" where the fields say Showstopper, so name lookups must use the SS4
        ''' form.
        ''' </summary>
        Public ReadOnly EditShowstopperNodes As New Permission("Edit SS4 Nodes", "")
        Public ReadOnly EditShowstopperGroupNodes As New Permission("Edit SS4 Group Nodes", "")
        ''' <summary>
        ''' LaunchStageEditor is registered under the name "Edit Stage Dims".
        ''' </summary>
        Public ReadOnly LaunchStageEditor As New Permission("Edit Stage Dims", "")

#End Region


        ''' <summary>
        ''' Must stay declared after every permission field. Module fields initialize in textual
        ''' order, so an entry for a field declared further down would read Nothing, and its .Path
        ''' would throw when the module is first used. The initializer calls Add for each pair, so
        ''' two permissions sharing a Path also throw on that first use, and then nothing in this
        ''' module can be reached.
        ''' </summary>
        Public ReadOnly PermissionsCollection As New Dictionary(Of String, Permission) _
            From {{AxisEditor.Path, AxisEditor}, {GoableEditor.Path, GoableEditor}, {CueRun.Path, CueRun},
                {IPAddress.Path, IPAddress}, {AutoReconnect.Path, AutoReconnect}, {ConnectionPollingInterval.Path, ConnectionPollingInterval},
                {PortNumber.Path, PortNumber}, {ModbusTimeout.Path, ModbusTimeout},
                {MaxFwdPosition.Path, MaxFwdPosition}, {MinRevPosition.Path, MinRevPosition}, {PositionScale.Path, PositionScale},
                {TargetTolerance.Path, TargetTolerance}, {MaxPositionError.Path, MaxPositionError}, {PositionLagTime.Path, PositionLagTime},
                {AbortOnPositionError.Path, AbortOnPositionError}, {PositionUnits.Path, PositionUnits}, {ResetPosition.Path, ResetPosition},
                {MotorMaxSpeed.Path, MotorMaxSpeed}, {DefaultSpeed.Path, DefaultSpeed}, {DefaultAccel.Path, DefaultAccel}, {DefaultDecel.Path, DefaultDecel},
                {MaxJogPercent.Path, MaxJogPercent}, {MinJogPercent.Path, MinJogPercent}, {ConfigureSLZParams.Path, ConfigureSLZParams},
                {PGain.Path, PGain}, {DGain.Path, DGain}, {DSampling.Path, DSampling}, {IGain.Path, IGain}, {ILimit.Path, ILimit},
                {WagonStyle.Path, WagonStyle}, {PeriaktosSides.Path, PeriaktosSides}, {WagonRotationClockwise.Path, WagonRotationClockwise},
                {WagonsSizeX.Path, WagonsSizeX}, {WagonsSizeY.Path, WagonsSizeY}, {WagonsSizeZ.Path, WagonsSizeZ}, {WagonOriginX.Path, WagonOriginX},
                {WagonOriginY.Path, WagonOriginY}, {WagonOriginZ.Path, WagonOriginZ}, {WagonOrientationX.Path, WagonOrientationX}, {WagonOrientationY.Path, WagonOrientationY},
                {WagonOrientationZ.Path, WagonOrientationZ}, {StagehandName.Path, StagehandName}, {StagehandActive.Path, StagehandActive},
                {MotorAxisType.Path, MotorAxisType}, {MotorSelectedSimulationHardware.Path, MotorSelectedSimulationHardware},
                {SoftStopTime.Path, SoftStopTime}, {MotorResetMethod.Path, MotorResetMethod}, {StrictTiming.Path, StrictTiming},
                {UpdateMotorFirmware.Path, UpdateMotorFirmware}, {ToggleLoadAlarms.Path, ToggleLoadAlarms}, {FxInput1Name.Path, FxInput1Name},
                {FxInput2Name.Path, FxInput2Name}, {FxInput3Name.Path, FxInput3Name}, {FxInput4Name.Path, FxInput4Name}, {FxOutput1Name.Path, FxOutput1Name},
                {FxOutput2Name.Path, FxOutput2Name}, {FxOutput3Name.Path, FxOutput3Name}, {FxOutput4Name.Path, FxOutput4Name}, {ModbusUnitId.Path, ModbusUnitId},
                {GroupMaxFwdPosition.Path, GroupMaxFwdPosition}, {GroupMinRevPosition.Path, GroupMinRevPosition}, {GroupTargetTolerance.Path, GroupTargetTolerance},
                {GroupMaxSpeed.Path, GroupMaxSpeed}, {GroupDefaultSpeed.Path, GroupDefaultSpeed}, {GroupDefaultAccel.Path, GroupDefaultAccel}, {GroupDefaultDecel.Path, GroupDefaultDecel},
                {GroupMaxJogPercent.Path, GroupMaxJogPercent}, {GroupMinJogPercent.Path, GroupMinJogPercent}, {GroupSlowTimeout.Path, GroupSlowTimeout},
                {GroupFastTimeout.Path, GroupFastTimeout}, {GroupScheduledTimeout.Path, GroupScheduledTimeout},
                {GroupAllowedToRunIndependentChildren.Path, GroupAllowedToRunIndependentChildren},
                {AcceptStagehandLoadCellConfig.Path, AcceptStagehandLoadCellConfig},
                {ResetLoadCellPeak.Path, ResetLoadCellPeak},
                {ResetLoadCellMin.Path, ResetLoadCellMin},
                {AcceptSpikemarkEncoderValues.Path, AcceptSpikemarkEncoderValues},
                {AcceptStagehandEncoderValues.Path, AcceptStagehandEncoderValues},
                {ClearEncoderOffset.Path, ClearEncoderOffset},
                {LaunchAbsoluteEncoderConfig.Path, LaunchAbsoluteEncoderConfig},
                {RedetectDrive.Path, RedetectDrive},
                {LaunchDriveAutoTune.Path, LaunchDriveAutoTune},
                {UntagStagehand.Path, UntagStagehand},
                {TagStagehand.Path, TagStagehand},
                {AddTag.Path, AddTag},
                {DeleteTag.Path, DeleteTag},
                {EditTag.Path, EditTag},
                {ImportStagehands.Path, ImportStagehands},
                {ExitSpikemark.Path, ExitSpikemark},
                {Save.Path, Save},
                {SaveAs.Path, SaveAs},
                {Open.Path, Open},
                {NewShow.Path, NewShow},
                {NewFromShow.Path, NewFromShow},
                {PlaybackColor.Path, PlaybackColor},
                {LivePlaybackSpeed.Path, LivePlaybackSpeed},
                {DefaultCueColor.Path, DefaultCueColor},
                {DefaultShow.Path, DefaultShow},
                {SpikemarkIPAddress.Path, SpikemarkIPAddress},
                {PlaybackStacking.Path, PlaybackStacking},
                {ResetPlaybackSpeed.Path, ResetPlaybackSpeed},
                {EditShowstopperNodes.Path, EditShowstopperNodes},
                {EditShowstopperGroupNodes.Path, EditShowstopperGroupNodes},
                {LaunchStageEditor.Path, LaunchStageEditor}}

        ''' <summary>
        ''' Exact, case-sensitive match on Path under the dictionary's default string comparer.
        ''' Returns Nothing for an unknown path. A Nothing path makes TryGetValue throw
        ''' ArgumentNullException.
        ''' </summary>
        Public Function GetPermissionByPath(path As String) As Permission
            ' On a miss, TryGetValue sets this out argument to Nothing itself, so Nothing is what
            ' a miss returns. The explicit initializer only keeps the local assigned before the
            ' call.
            Dim permission As Permission = Nothing
            ' The Boolean result of TryGetValue is discarded. Callers tell a hit from a miss only
            ' by checking the returned value for Nothing.
            PermissionsCollection.TryGetValue(path, permission)
            ' Callers must test the result for Nothing before reading its Name or Path.
            Return permission
        End Function

        ''' <summary>
        ''' Linear scan over every permission, returning Nothing when no name matches.
        ''' SpikemarkPrincipal calls this only after the path lookup misses.
        ''' </summary>
        Public Function GetPermissionByName(name As String) As Permission
            ' Each value may be compared before a miss is reported, so the cost grows with the
            ' size of the collection. Unlike the path lookup, a Nothing name does not throw here.
            ' Visual Basic string equality treats Nothing as an empty string, and no name in this
            ' module is empty, so the result is Nothing. Case sensitivity follows the project's
            ' Option Compare setting.
            Return PermissionsCollection.Values.FirstOrDefault(Function(p) p.Name = name)
        End Function

    End Module

End Namespace
