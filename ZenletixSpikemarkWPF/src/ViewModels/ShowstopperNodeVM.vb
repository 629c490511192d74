Imports Zenletix.SpikemarkCore

Namespace ViewModels
    ''' <summary>
    ''' Shows one e-stop node of the show's Showstopper, found by its number.
    ''' </summary>
    Public Class ShowstopperNodeVM
        Inherits PersistableViewModel
        Implements IShowstopperNodeVM

        Private ReadOnly _id As Integer

        Public Sub New(id As Integer)
            _id = id
        End Sub

        Public ReadOnly Property Id As Integer? Implements IShowstopperNodeVM.Id
            Get
                Return _id
            End Get
        End Property

        ''' <summary>
        ''' The node with this number, or Nothing while the show has no Showstopper.
        ''' </summary>
        Private ReadOnly Property Node As ShowstopperNode
            Get
                Dim showstopper = Show.Instance.Showstopper
                If showstopper Is Nothing OrElse Not showstopper.Nodes.ContainsKey(_id) Then Return Nothing
                Return showstopper.Nodes(_id)
            End Get
        End Property

        Public ReadOnly Property Name As String Implements IShowstopperNodeVM.Name
            Get
                Return Node?.Name
            End Get
        End Property

        ''' <summary>
        ''' Unknown while the show has no Showstopper.
        ''' </summary>
        Public ReadOnly Property Status As ShowstopperNode.ShowstopperNodeStatus Implements IShowstopperNodeVM.Status
            Get
                Dim n As ShowstopperNode = Node
                If n Is Nothing Then Return ShowstopperNode.ShowstopperNodeStatus.Unknown
                Return n.Status
            End Get
        End Property

        ''' <summary>
        ''' False while the show has no Showstopper.
        ''' </summary>
        Public ReadOnly Property Active As Boolean Implements IShowstopperNodeVM.Active
            Get
                Dim n As ShowstopperNode = Node
                Return n IsNot Nothing AndAlso n.Active
            End Get
        End Property

        ''' <summary>
        ''' The tree shows each node by its name.
        ''' </summary>
        Public Overrides Function ToString() As String
            Return Name
        End Function
    End Class
End Namespace
