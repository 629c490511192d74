Imports Zenletix.SpikemarkCore

Namespace ViewModels
    ''' <summary>
    ''' The stage a motor's property panel belongs to.
    ''' </summary>
    Public Class StageViewModel
        Inherits BaseViewModel

        Private ReadOnly _stage As Stage

        Public Sub New(stage As Stage)
            _stage = stage
        End Sub
    End Class
End Namespace
