Imports Zenletix.SpikemarkCore

Namespace ViewModels
    ''' <summary>
    ''' One entry of the showstopper tree: an e-stop node or a group of them.
    ''' </summary>
    Public Interface IShowstopperNodeVM

        ''' <summary>
        ''' The e-stop node's number, or Nothing for a group.
        ''' </summary>
        ReadOnly Property Id As Integer?

        ReadOnly Property Name As String

        ReadOnly Property Status As ShowstopperNode.ShowstopperNodeStatus

        ''' <summary>
        ''' Only active entries are shown in the tree.
        ''' </summary>
        ReadOnly Property Active As Boolean

    End Interface
End Namespace
