Namespace Controls
Partial Public Class PlaybacksControl
    Inherits System.Windows.Controls.UserControl
    
    '''<summary>
    '''grdPlaybacks Name Field
    '''</summary>
    Friend WithEvents grdPlaybacks As Global.System.Windows.Controls.Grid
End Class
End Namespace
