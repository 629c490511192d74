' Opens a modal tag dialog and, unless its result is False, hands the new tag to the tag manager
' of the selected-tag provider.
Imports Zenletix.SpikemarkCore.Auth.Aspects
Imports ZENLETIX.Logging
Imports PostSharp.Patterns.Diagnostics

Namespace Commands.TagCommands
<Log(AttributeExclude:=True)>
Public Class AddTagCommand
	Inherits BaseTagCommand

	Private _Name As String = "Add Tag"
	Sub New(tagProvider As ViewModels.ISelectedTagProvider)
		MyBase.New(tagProvider)
	End Sub

	Protected Overrides ReadOnly Property Name As String
		Get
			Return _Name
		End Get
	End Property

	''' <summary>
	''' Returns True for any parameter.
	''' </summary>
	Protected Overrides Function SecureCanExecute(parameter As Object) As Boolean
		Return True
	End Function

	<AuthorizationAspect(PermissionName:="Add Tag")>
	Protected Overrides Sub SecureExecute(parameter As Object)
		ActivityLog.LogInfo("Add Tag Command", "Execute")
		Dim tagWindow As New TagWindow()
		' Owned by the main window, so it centres on that window and stays above it.
		tagWindow.Owner = My.Application.MainWindow
		tagWindow.WindowStartupLocation = System.Windows.WindowStartupLocation.CenterOwner

		' A False dialog result returns without adding a tag.
		If (Not tagWindow.ShowDialog()) Then
			Return
		End If

		_tagProvider.TagManager.AddNewTag(tagWindow.NewTag)
	End Sub
End Class
End Namespace
