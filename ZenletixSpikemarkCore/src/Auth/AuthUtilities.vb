' Sets up the built-in roles as shared SpikemarkRole fields, filling their permission lists from
' the SpikemarkPermissions members imported by name. Commissioner, Programmer and Operator are
' nested: every permission in Operator's list also appears in Programmer's, and every one in
' Programmer's appears in Commissioner's. Admin and Guest get empty lists and False as the third
' argument, while the three listed roles pass True and an empty description. The fields are not
' ReadOnly, so any code that reassigns one changes the role every other caller sees. An edit-mode
' enum and an obsolete permission enum close the module.
Imports Zenletix.SpikemarkCore.Auth.Permissions
Imports Zenletix.SpikemarkCore.Auth.Roles

Imports Zenletix.SpikemarkCore.Auth.Permissions.SpikemarkPermissions

Namespace Auth
    ''' <summary>
    ''' Module members are shared and reachable without qualification from anywhere that imports the
    ''' Auth namespace, so each role below exists once per process.
    ''' </summary>
    Public Module AuthUtilities

        ''' <summary>
        ''' Admin is the only role here whose last constructor argument is True. Its permission list
        ''' is empty, so any access it has cannot come from entries in that list.
        ''' </summary>
        Public DefaultAdminRole As SpikemarkRole = New SpikemarkRole("Admin",
        New List(Of Permission),
        False,
        "Admin in Spikemark who has all permissions; use this role sparingly!",
        True)


        ''' <summary>
        ''' Commissioner has the longest list and includes all 31 Programmer entries. PositionUnits
        ''' is the one entry written with its SpikemarkPermissions prefix; the bare name may clash
        ''' with another symbol in scope.
        ''' </summary>
        Public DefaultCommissioner As SpikemarkRole = New SpikemarkRole("Commissioner",
        New List(Of Permission) From {
            AxisEditor,
            GoableEditor,
            CueRun,
            IPAddress,
            AutoReconnect,
            ConnectionPollingInterval,
            PortNumber,
            ModbusTimeout,
            MaxFwdPosition,
            MinRevPosition,
            PositionScale,
            TargetTolerance,
            MaxPositionError,
            PositionLagTime,
            AbortOnPositionError,
            SpikemarkPermissions.PositionUnits,
            MotorMaxSpeed,
            DefaultSpeed,
            DefaultAccel,
            DefaultDecel,
            MaxJogPercent,
            MinJogPercent,
            PGain,
            DGain,
            DSampling,
            IGain,
            ILimit,
            WagonStyle,
            PeriaktosSides,
            WagonRotationClockwise,
            WagonsSizeX,
            WagonsSizeY,
            WagonsSizeZ,
            WagonOriginX,
            WagonOriginY,
            WagonOriginZ,
            WagonOrientationX,
            WagonOrientationY,
            WagonOrientationZ,
            StagehandName,
            StagehandActive,
            MotorAxisType,
            MotorSelectedSimulationHardware,
            SoftStopTime,
            MotorResetMethod,
            StrictTiming,
            UpdateMotorFirmware,
            ToggleLoadAlarms,
            FxInput1Name,
            FxInput2Name,
            FxInput3Name,
            FxInput4Name,
            FxOutput1Name,
            FxOutput2Name,
            FxOutput3Name,
            FxOutput4Name,
            ModbusUnitId,
            GroupMaxFwdPosition,
            GroupMinRevPosition,
            GroupTargetTolerance,
            GroupMaxSpeed,
            GroupDefaultSpeed,
            GroupDefaultAccel,
            GroupDefaultDecel,
            GroupMaxJogPercent,
            GroupMinJogPercent,
            ConfigureSLZParams,
            GroupSlowTimeout,
            GroupFastTimeout,
            GroupScheduledTimeout,
            GroupAllowedToRunIndependentChildren,
            AcceptStagehandLoadCellConfig,
            LaunchAbsoluteEncoderConfig,
            AcceptSpikemarkEncoderValues,
            AcceptStagehandEncoderValues,
            ClearEncoderOffset,
            ResetPosition,
            ResetLoadCellMin,
            ResetLoadCellPeak,
            LaunchDriveAutoTune,
            UntagStagehand,
            TagStagehand,
            AddTag,
            DeleteTag,
            EditTag,
            ImportStagehands,
            ExitSpikemark,
            Save,
            SaveAs,
            Open,
            NewShow,
            NewFromShow,
            PlaybackColor,
            LivePlaybackSpeed,
            SpikemarkIPAddress,
            DefaultCueColor,
            DefaultShow,
            EditShowstopperNodes,
            EditShowstopperGroupNodes,
            LaunchStageEditor
            },
        True,
        "",
        False)

        ''' <summary>
        ''' Programmer holds 31 permissions. It adds editing, file and show-default entries such as
        ''' GoableEditor, Save, NewShow and DefaultCueColor on top of the Operator set.
        ''' </summary>
        Public DefaultProgrammerRole As SpikemarkRole = New SpikemarkRole("Programmer",
        New List(Of Permission) From {
            GoableEditor,
            CueRun,
            MaxFwdPosition,
            MinRevPosition,
            DefaultSpeed,
            DefaultAccel,
            DefaultDecel,
            MaxJogPercent,
            MinJogPercent,
            WagonsSizeX,
            WagonsSizeY,
            WagonsSizeZ,
            StagehandActive,
            ToggleLoadAlarms,
            AcceptStagehandLoadCellConfig,
            LaunchAbsoluteEncoderConfig,
            AcceptSpikemarkEncoderValues,
            AcceptStagehandEncoderValues,
            ResetPosition,
            ResetLoadCellMin,
            ResetLoadCellPeak,
            ImportStagehands,
            ExitSpikemark,
            Save,
            SaveAs,
            Open,
            NewShow,
            NewFromShow,
            DefaultCueColor,
            DefaultShow,
            LivePlaybackSpeed
            },
        True,
        "",
        False)


        ''' <summary>
        ''' Operator holds 18 permissions, all drawn from the Programmer list. Of the file actions
        ''' it keeps only Open and ExitSpikemark, so it has no Save, SaveAs or NewShow.
        ''' </summary>
        Public DefaultOperatorRole As SpikemarkRole = New SpikemarkRole("Operator",
        New List(Of Permission) From {
            CueRun,
            MaxJogPercent,
            MinJogPercent,
            WagonsSizeX,
            WagonsSizeY,
            WagonsSizeZ,
            StagehandActive,
            ToggleLoadAlarms,
            AcceptStagehandLoadCellConfig,
            LaunchAbsoluteEncoderConfig,
            AcceptSpikemarkEncoderValues,
            AcceptStagehandEncoderValues,
            ResetPosition,
            ResetLoadCellMin,
            ResetLoadCellPeak,
            ExitSpikemark,
            Open,
            LivePlaybackSpeed
            },
        True,
        "",
        False)

        ''' <summary>
        ''' Guest has an empty list like Admin but passes False as its last argument, which is the
        ''' only constructor difference between the two besides name and description.
        ''' </summary>
        Public DefaultGuestRole As SpikemarkRole = New SpikemarkRole("Guest",
        New List(Of Permission),
        False,
        "Guest in Spikemark - used for the most limited access.",
        False)

        ''' <summary>
        ''' Without explicit values, VB numbers these members from zero, giving ReadWrite 0, Read 1
        ''' and Hidden 2. Reordering them changes any stored or compared integer value.
        ''' </summary>
        Public Enum EditModeType
            ReadWrite
            Read
            Hidden
        End Enum

        ''' <summary>
        ''' Marked Obsolete, so every use compiles with a warning, and its single Admin member keeps
        ''' existing callers building.
        ''' </summary>
        <Obsolete("Moving to more granular permissions")>
        Public Enum PermissionType
            Admin
        End Enum
    End Module
End Namespace
