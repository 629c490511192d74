Option Strict Off

Imports Zenletix.SpikemarkCore
Imports Zenletix.SpikemarkCore.Persistence.V2.Models
Imports ZENLETIX.Logging

Public Class CreatePresetDialog

    Dim _oldCue As OldCue
    Dim _oldPreset As OldPreset

    ''' <summary>
    ''' True only when built from an existing preset; it decides whether saving edits that preset or
    ''' adds a new one.
    ''' </summary>
    Dim _isUpdate As Boolean = False

    Public Sub New(c As OldCue)

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        _oldCue = c
        txtBxName.Focus()

    End Sub

    Public Sub New(p As OldPreset)

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        _oldPreset = p
        _isUpdate = True

        ' Prefilled, so saving unchanged text keeps the preset's current values.
        txtBxName.Text = _oldPreset.Name
        txtBxDescription.Text = _oldPreset.Description


    End Sub

    Private Sub SavePreset_Click(sender As Object, e As System.Windows.RoutedEventArgs)

        If _isUpdate = True Then
            UpdatePreset()
        Else

            ActivityLog.LogInfo("Create Preset Dialog", "Create preset executed.")
            ' The preset is added to the show first, then its name and description are set from
            ' the text boxes.
            Dim preset As OldPreset = SpikemarkCore.Show.Instance.OldPresets.Add(_oldCue)
            preset.Name = txtBxName.Text
            preset.Description = txtBxDescription.Text
            Me.Close()

        End If


    End Sub


    ''' <summary>
    ''' Edits the existing preset in place; unlike creation, nothing is logged.
    ''' </summary>
    Private Sub UpdatePreset()

        _oldPreset.Name = txtBxName.Text
        _oldPreset.Description = txtBxDescription.Text
        Me.Close()

    End Sub


End Class
