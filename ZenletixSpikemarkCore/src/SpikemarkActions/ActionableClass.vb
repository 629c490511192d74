' Collects IActionableProperty instances in a list that callers extend through
' AddActionableProperty.
Namespace SpikemarkActions
Public Class ActionableClass
    Public Property ActionableProperties As New List(Of IActionableProperty)

    Public Sub AddActionableProperty(actionableProperty As IActionableProperty)
        Me.ActionableProperties.Add(actionableProperty)
    End Sub
End Class
End Namespace
