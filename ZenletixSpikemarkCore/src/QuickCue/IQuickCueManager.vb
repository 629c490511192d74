' Contract for a quick cue controller: an on/off switch, load/run/unload/destroy commands and
' read-only status, stagehands and message.
Namespace QuickCue
Public Interface IQuickCueManager
    Property Active As Boolean
    ReadOnly Property IsRunning As Boolean
    ReadOnly Property Status As MovementStateEnum
    ReadOnly Property Stagehands As IdentityStagehandList
    ReadOnly Property Message As String
    Sub Load()
    Sub Run()
    Sub Unload()
    Sub Destroy()
End Interface
End Namespace
