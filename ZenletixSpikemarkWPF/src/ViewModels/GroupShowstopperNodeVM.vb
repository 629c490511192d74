Imports Zenletix.SpikemarkCore

Namespace ViewModels
    ''' <summary>
    ''' A named group in the showstopper tree. Its status is worked out from its children by
    ''' ShowstopperVM and handed in through UpdateStatus.
    ''' </summary>
    Public Class GroupShowstopperNodeVM
        Inherits PersistableViewModel
        Implements IShowstopperNodeVM

        Private ReadOnly _name As String
        Private _status As ShowstopperNode.ShowstopperNodeStatus = ShowstopperNode.ShowstopperNodeStatus.Unknown

        Public Sub New(name As String)
            _name = name
        End Sub

        ''' <summary>
        ''' Always Nothing: a group is no e-stop node.
        ''' </summary>
        Public ReadOnly Property Id As Integer? Implements IShowstopperNodeVM.Id
            Get
                Return Nothing
            End Get
        End Property

        Public ReadOnly Property Name As String Implements IShowstopperNodeVM.Name
            Get
                Return _name
            End Get
        End Property

        Public Property Active As Boolean Implements IShowstopperNodeVM.Active

        Public ReadOnly Property Status As ShowstopperNode.ShowstopperNodeStatus Implements IShowstopperNodeVM.Status
            Get
                Return _status
            End Get
        End Property

        ''' <summary>
        ''' Notifies "Status" only when the value changes.
        ''' </summary>
        Public Sub UpdateStatus(status As ShowstopperNode.ShowstopperNodeStatus)
            If status = _status Then Return
            _status = status
            NotifyPropertyChanged(NameOf(Me.Status))
        End Sub

        ''' <summary>
        ''' The tree shows each group by its name.
        ''' </summary>
        Public Overrides Function ToString() As String
            Return Name
        End Function
    End Class
End Namespace
