Imports System.ComponentModel
Imports System.Windows.Input

Imports Zenletix.SpikemarkCore.Auth.Aspects
Imports Zenletix.SpikemarkWPF.ViewModels
Imports Zenletix.SpikemarkWPF.ViewModels.Triggers
Imports Zenletix.SpikemarkCore
Imports Zenletix.SpikemarkCore.Triggers
Imports Zenletix.SpikemarkWPF.ViewModels.Presets

Namespace Commands.PresetCommands
''' <summary>
''' Creates a preset for the sequence run by a playback go trigger, then opens it in the preset
''' editor.
''' </summary>
Public Class AddPresetCommand
    Inherits SecuredCommand

    Private ReadOnly _presetCollection As PresetCollection
    Private ReadOnly _pbManager As IPlaybackManager


#Region "SMC_REGION_SAA"

    'All code in the region between the SMC REGION comments is protected; do not modify the protected regions.  Code before the SMC Region comments and after the end of SMC region section are not protected.
    Private _Name As String = "Add Preset"

    Protected Overrides ReadOnly Property Name As String
        Get
            Return _Name
        End Get
    End Property

    ''' <summary>
    ''' Evaluates if the actions taken can be run.
    ''' </summary>
    ''' <param name="parameter">The playback go trigger the preset is made for</param>
    ''' <returns>true if it can run, false if not</returns>
    Protected Overrides Function SecureCanExecute(ByVal parameter As Object) As Boolean
        If (_presetCollection Is Nothing) = True Then Return False
        If (_pbManager Is Nothing) = True Then Return False
        ' The parameter must be a PlaybackGoTriggerVM, so a Nothing parameter disables the
        ' command.
        If TypeOf (parameter) Is PlaybackGoTriggerVM = False Then Return False

        Return True
    End Function

    ''' <summary>
    ''' Execute the action of adding a preset to the collection 
    ''' </summary>
    ''' <param name="parameter">The playback go trigger the preset is made for</param>
    <AuthorizationAspect(PermissionName:="Goable Editor")>
    Protected Overrides Sub SecureExecute(ByVal parameter As Object)
        ' The permission checked is "Goable Editor", the same one DeletePresetCommand uses, not
        ' this command's Name. The checks are repeated because Execute may run without CanExecute.
        If _presetCollection Is Nothing Then Return

        Dim goTriggerVM As PlaybackGoTriggerVM = TryCast(parameter, PlaybackGoTriggerVM)

        If goTriggerVM IsNot Nothing Then
            ' DirectCast throws InvalidCastException if the trigger's Executee is not a Sequence.
            Dim newPreset As New Preset(DirectCast(goTriggerVM.BackingPlaybackGoTrigger.Executee, Sequence))

            newPreset.Description = "New Preset"

            ' The preset is added before the editor opens, so it stays in the collection even if
            ' editing is skipped or cancelled.
            _presetCollection.Add(newPreset)
            Dim newPresetVM As PresetVM = New PresetVM(newPreset, _presetCollection, _pbManager)

            If newPresetVM IsNot Nothing Then
                Dim editCommand As ICommand = New EditPresetCommand

                ' The editor opens only if EditPresetCommand accepts the new view model.
                If editCommand.CanExecute(newPresetVM) Then
                    editCommand.Execute(newPresetVM)
                End If
            End If
        End If
    End Sub

#End Region

    'All code between here and the end is not in a protected region.

    Public Sub New(ByVal presetCollection As PresetCollection, ByVal pbManager As IPlaybackManager)
        _presetCollection = presetCollection
        _pbManager = pbManager
    End Sub
End Class
End Namespace
