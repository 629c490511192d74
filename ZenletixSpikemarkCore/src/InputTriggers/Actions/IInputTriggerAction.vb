' Describes an action that can handle an OSC message or a general parameter, each paired with a
' Can query, and returns a response message; NextAction links actions into a chain.
Imports Zenletix.SpikemarkCore.OpenSoundControl
Imports Zenletix.SpikemarkCore.InputTriggers.Actions.Responses

Namespace InputTriggers.Actions
    Public Interface IInputTriggerAction

#Region "Properties"

        Property NextAction As IInputTriggerAction

        Property IsEnabled As Boolean

#End Region

#Region "Methods"

        Function CanHandleOSC(ByVal oscMsg As Message) As Boolean

        Function HandleOSC(ByVal oscMsg As Message) As IActionResponseMessage

        Function CanExecute(ByVal param As Object) As Boolean

        Function Execute(ByVal param As Object) As IActionResponseMessage

#End Region

    End Interface
End Namespace
