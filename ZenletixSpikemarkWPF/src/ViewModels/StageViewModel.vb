Imports Zenletix.SpikemarkCore

Namespace ViewModels
    ''' <summary>
    ''' The stage a motor's property panel belongs to.
    ''' </summary>
    Public Class StageViewModel
        Inherits BaseViewModel

        Public Sub New(stage As Stage)
        End Sub
    End Class
End Namespace
