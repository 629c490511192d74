''' <summary>
'''     Interaction logic for EncoderErrorResolver.xaml
''' </summary>
Partial Public Class EncoderErrorResolver
    ''' <summary>
    ''' All bindings in this dialog resolve against the given position view model.
    ''' </summary>
    Public Sub New(positionVM As ViewModels.PositionViewModel)

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        DataContext = positionVM
    End Sub
End Class
