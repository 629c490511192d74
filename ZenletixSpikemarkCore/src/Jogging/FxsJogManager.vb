' Jogs effects devices by switching one output on for the whole jog. The constructor validates the
' selection and caches it as Fx items. StartJog turns the given output number on for every cached
' device. EndJog turns that same remembered number off and then clears the base jog state.
Namespace Jogging
    Public Class FxsJogManager
        Inherits BaseJogManager

        Private _outputNumber As Integer
        Private _fxs As List(Of Fx)


        Public Sub New(stagehandList As IdentityStagehandList)
            MyBase.New(stagehandList)
        End Sub

        Protected ReadOnly Property Fxs As IList(Of Fx)
            Get
                Return _fxs
            End Get
        End Property

        Public Overrides ReadOnly Property JoggingPosition As String

        ''' <summary>
        ''' Runs from the base constructor. A selection that is not all Fxs throws, so a manager
        ''' never holds a mixed list.
        ''' </summary>
        Protected Overrides Sub SetStagehandsToJog(stagehandList As IdentityStagehandList)
            If Not stagehandList.IsFxs Then Throw New ArgumentException("FxJogManager only operates on Fxs")
            MyBase.SetStagehands(stagehandList)
            _fxs = New List(Of Fx)
            For Each item In Me.Stagehands.Items
                _fxs.Add(DirectCast(item, Fx))
            Next
        End Sub

        Public Overrides Sub PrepJog()

        End Sub

        Public Overrides Sub StartJog(ByVal outputNumber As Integer)
            MyBase.StartJog(outputNumber)
            ' Stored so that EndJog disables exactly the output StartJog enabled.
            _outputNumber = outputNumber
            For Each fxDevice In _fxs
                fxDevice.EnableOutput(_outputNumber)
            Next
        End Sub

        Public Overrides Sub HandleNewJogSpeed(ByVal newSpeed As Integer)

        End Sub

        Public Overrides Sub IncrementJogPosition(increment As Double, Optional delayStartMS As Integer = 700)

        End Sub

        Public Overrides Sub EndJog()
            For Each fxDevice In _fxs
                fxDevice.DisableOutput(_outputNumber)
            Next
            MyBase.EndJog()
        End Sub

    End Class
End Namespace
