Imports System.ComponentModel
Imports System.Windows

Imports Zenletix.SpikemarkCore.Auth.Aspects
Imports Zenletix.SpikemarkWPF.ViewModels
Imports Zenletix.SpikemarkCore.Triggers
Imports Zenletix.SpikemarkWPF.ViewModels.Triggers
Imports Zenletix.SpikemarkCore
Imports Zenletix.SpikemarkWPF.ViewModels.Presets

Namespace Commands.PresetCommands
''' <summary>
''' Removes a preset from the collection and detaches it from the sequence it drives, unless either
''' one is running.
''' </summary>
Public Class DeletePresetCommand
    Inherits SecuredCommand


#Region "SMC_REGION_SAA"

    'All code in the region between the SMC REGION comments is protected; do not modify the protected regions.  Code before the SMC Region comments and after the end of SMC region section are not protected.
    Private _Name As String = "Delete Preset"

    Protected Overrides ReadOnly Property Name As String
        Get
            Return _Name
        End Get
    End Property

    ''' <summary>
    ''' Evaluates if the actions taken can be run.
    ''' </summary>
    ''' <param name="parameter">The preset view model to delete</param>
    ''' <returns>true if it can run, false if not</returns>
    Protected Overrides Function SecureCanExecute(ByVal parameter As Object) As Boolean
        If (_presetCollection Is Nothing) = True Then Return False
        If TypeOf (parameter) Is PresetVM = False Then Return False

        Return True
    End Function

    ''' <summary>
    ''' Execute the action of removing a preset from the collection
    ''' </summary>
    ''' <param name="parameter">The preset view model to delete</param>
    <AuthorizationAspect(PermissionName:="Goable Editor")>
    Protected Overrides Sub SecureExecute(ByVal parameter As Object)
        If _presetCollection Is Nothing Then Return

        Dim selectedPresetVM As PresetVM = TryCast(parameter, PresetVM)

        If selectedPresetVM Is Nothing Then Return
        ' A running preset is never deleted. The command returns silently and gives the user no
        ' feedback.
        If selectedPresetVM.BackingGoable.State.IsRunning = True Then Return

        'delete the setting child
        Dim selectedPreset As Preset = selectedPresetVM.BackingPreset
        Dim l = selectedPreset.GetChildrenOfType(Of Sequence)
        ' A preset with no Sequence child is left in the collection untouched.
        If l.Count < 1 Then Return
        Dim s As Sequence = l(0)

        ' The preset is also kept while its sequence is running.
        If s.State.IsRunning Then Return

        ' The preset's first executee is unlinked from the sequence before the preset is removed.
        ' This keeps the sequence from holding a link to a removed preset.
        s.RemoveSecondaryExecutor(selectedPreset.Executees.FirstOrDefault)

        _presetCollection.Remove(selectedPresetVM.BackingGoable)

        ' This runs after removal. Every MovementEditorWindow is reset, not only the one showing
        ' this preset.
        ClearOpenPresetEditorWindows()
    End Sub

#End Region

    'All code between here and the end is not in a protected region.

    Private ReadOnly _presetCollection As PresetCollection


    Public Sub New(ByVal presetCollection As PresetCollection)
        MyBase.New()
        _presetCollection = presetCollection
    End Sub

    ''' <summary>
    ''' PresetEditorWindows hold references to the preset they are trying to edit. These linger even after
    ''' the preset is deleted.
    ''' </summary>
    Private Sub ClearOpenPresetEditorWindows()
        For Each w As Window In Application.Current.Windows
            If TypeOf (w) Is MovementEditorWindow Then
                ' Replacing the content drops the window's reference to the deleted preset, so it
                ' cannot be edited afterwards.
                CType(w, MovementEditorWindow).Content = New NullGoableEditorVM()
            End If
        Next
    End Sub
End Class
End Namespace
