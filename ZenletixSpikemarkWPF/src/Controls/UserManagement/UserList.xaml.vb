Imports System.Windows
Imports System.Windows.Controls
Imports Zenletix.SpikemarkWPF.ViewModels.Auth

Namespace Controls.UserManagement
''' <summary>
''' Interaction logic for UserList.xaml
''' </summary>
Public Class UserList
	''' <summary>
	''' Initializes a new instance of the <see cref="UserList" /> class.
	''' </summary>
	Public Sub New
		InitializeComponent
		AddHandler Loaded, AddressOf OnLoaded
	End Sub

	''' <summary>
	''' This runs on Loaded because the inherited DataContext may not be there yet in the
	''' constructor. Any other context type is ignored.
	''' </summary>
	Private Sub OnLoaded(sender As Object, e As RoutedEventArgs)
		Dim userMgmtVM = TryCast(DataContext, UserManagementVM)
		If userMgmtVM Is Nothing Then
			Return
		End If

	End Sub
End Class
End Namespace
