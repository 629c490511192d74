Namespace Controls
Partial Public Class PlaybackControl
    Inherits System.Windows.Controls.UserControl
    
    '''<summary>
    '''pnlLoaded Name Field
    '''</summary>
    Friend WithEvents pnlLoaded As Global.System.Windows.Controls.StackPanel
    
    '''<summary>
    '''grdLoaded Name Field
    '''</summary>
    Friend WithEvents grdLoaded As Global.System.Windows.Controls.Grid
    
    '''<summary>
    '''txtCueNumber Name Field
    '''</summary>
    Friend WithEvents txtCueNumber As Global.System.Windows.Controls.TextBlock
    
    '''<summary>
    '''txtDisplayName Name Field
    '''</summary>
    Friend WithEvents txtDisplayName As Global.System.Windows.Controls.TextBlock
    
    '''<summary>
    '''txtSteps Name Field
    '''</summary>
    Friend WithEvents txtSteps As Global.System.Windows.Controls.TextBlock
    
    '''<summary>
    '''txtDescription Name Field
    '''</summary>
    Friend WithEvents txtDescription As Global.System.Windows.Controls.TextBlock
    
    '''<summary>
    '''txtTime Name Field
    '''</summary>
    Friend WithEvents txtTime As Global.System.Windows.Controls.TextBlock
    
    '''<summary>
    '''pnlControls Name Field
    '''</summary>
    Friend WithEvents pnlControls As Global.System.Windows.Controls.StackPanel
    
    '''<summary>
    '''sldSpeed Name Field
    '''</summary>
    Friend WithEvents sldSpeed As Global.Zenletix.SpikemarkWPF.Authorization.CustomElements.SecurableSlider
    
    '''<summary>
    '''txtSpeed Name Field
    '''</summary>
    Friend WithEvents txtSpeed As Global.System.Windows.Controls.TextBlock
    
    '''<summary>
    '''btnGo Name Field
    '''</summary>
    Friend WithEvents btnGo As Global.System.Windows.Controls.Button
    
    '''<summary>
    '''btnStop Name Field
    '''</summary>
    Friend WithEvents btnStop As Global.System.Windows.Controls.Button
    
    '''<summary>
    '''lstActiveSequences Name Field
    '''</summary>
    Friend WithEvents lstActiveSequences As Global.System.Windows.Controls.ListBox
End Class
End Namespace
