''' <summary>
''' Exposes one PresetCollection created with the provider, and every read of Presets returns that
''' same instance.
''' </summary>
Public Class EmptyPresetProvider
    Implements IPresetProvider
    Private _Presets As New PresetCollection
    Public ReadOnly Property Presets As PresetCollection Implements IPresetProvider.Presets
        Get
            Return _Presets
        End Get
    End Property
End Class
