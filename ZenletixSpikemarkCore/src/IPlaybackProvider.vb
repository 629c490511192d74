''' <summary>
''' Exposes the observable set of Playback objects, without a setter.
''' </summary>
Public Interface IPlaybackProvider
    ReadOnly Property Playbacks As Global.ZENLETIX.DataStructures.ObservableSet(Of Playback)
End Interface
