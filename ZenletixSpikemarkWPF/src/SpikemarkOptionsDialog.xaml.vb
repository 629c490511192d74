Imports System.Windows
Imports System.Windows.Controls
Imports Zenletix.SpikemarkWPF.ViewModels

Imports Zenletix.SpikemarkCore
Imports Microsoft.Win32

Partial Public Class SpikemarkOptionsDialog

#Region " Constructor "

    Public Sub New()
        InitializeComponent()
    End Sub

#End Region

#Region " Event Handlers "

    Private Sub defaultShowBrowse_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        ' The file picker opens only when AuthProvider authorizes "Default Show"; otherwise the
        ' click does nothing.
        If AuthProvider.Instance.IsAuthorized("Default Show") Then

            Dim dlg As New OpenFileDialog()
            dlg.Multiselect = False
            ' Only .avs files are listed, starting in the user's Documents folder.
            dlg.Filter = "Text files (*.avs)|*.avs"
            dlg.InitialDirectory = Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments)

            ' ShowDialog returns a nullable Boolean; comparing it with True skips both False and
            ' Nothing, leaving DefaultShow unchanged on cancel.
            If dlg.ShowDialog() = True Then
                ' DirectCast throws unless the DataContext is a SpikemarkOptionsViewModel.
                Dim viewModel As SpikemarkOptionsViewModel = DirectCast(DataContext, SpikemarkOptionsViewModel)
                viewModel.DefaultShow = dlg.FileName
            End If
        End If
    End Sub

#End Region

End Class
