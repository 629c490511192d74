''' <summary>
''' Exposes the PresetCollection, without a setter.
''' </summary>
Public Interface IPresetProvider
    ReadOnly Property Presets As PresetCollection
End Interface
