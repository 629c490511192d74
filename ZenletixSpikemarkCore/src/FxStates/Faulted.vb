' Fx state that overrides no event handler, so only the inherited link-closed and emergency-stop
' transitions can leave it.
Imports Zenletix.SpikemarkCore.Movements

Namespace FxStates
Public Class Faulted
  Inherits FxState

  Public Sub New(ByVal fx As Fx)
    MyBase.New(fx)
  End Sub

  Public Overrides ReadOnly Property StateName As String
    Get
      Return "Faulted"
    End Get
  End Property

  Public Overrides Function ToString() As String
    Return "Fault"
  End Function
End Class
End Namespace
