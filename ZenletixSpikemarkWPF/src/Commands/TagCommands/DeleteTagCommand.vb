' Deletes the currently selected tag through the provider's tag manager. The command is enabled
' only when an existing tag is selected and that tag is not the manager's all-stagehands tag. The
' constructor subscribes to the provider's property changes, so a new tag selection re-raises the
' can-execute notification and bound controls check availability again.
Imports ZENLETIX.SpikemarkCore.Auth.Aspects
Imports Zenletix.SpikemarkWPF.ViewModels

Namespace Commands.TagCommands

    ''' <summary>
    ''' The Delete Tag command
    ''' </summary>
    Public Class DeleteTagCommand
        Inherits BaseTagCommand

        ''' <exception cref="ArgumentNullException">If the tagProvider is null</exception>
        Public Sub New(tagProvider As ISelectedTagProvider)
            MyBase.New(tagProvider)
            AddHandler _tagProvider.PropertyChanged, AddressOf HandleProviderPropertyChanged
        End Sub

        Private _Name As String = "Delete Tag"
        Protected Overrides ReadOnly Property Name As String
            Get
                Return _Name
            End Get
        End Property

        Protected Overrides Function SecureCanExecute(parameter As Object) As Boolean
            ' The comparison uses IsNot, so only that exact all-stagehands tag instance is
            ' protected. With nothing selected, AndAlso short-circuits before the second check
            ' reads the tag.
            Return (Me._tagProvider.SelectedExistingTag IsNot Nothing) AndAlso (Me._tagProvider.SelectedExistingTag IsNot Me._tagProvider.TagManager.AllStagehandsTag)
        End Function

        <AuthorizationAspect(PermissionName:="Delete Tag")>
        Protected Overrides Sub SecureExecute(parameter As Object)
            ZENLETIX.Logging.ActivityLog.LogInfo("Delete Tag Command", "Execute")
            _tagProvider.TagManager.DeleteTag(_tagProvider.SelectedExistingTag)
        End Sub

        ''' <summary> Handle property changes from the tag provider </summary>
        Private Sub HandleProviderPropertyChanged(sender As Object, e As System.ComponentModel.PropertyChangedEventArgs)
            If e.PropertyName = NameOf(ISelectedTagProvider.SelectedExistingTag) Then
                RaiseCanExecuteChanged(Nothing, Nothing)
            End If
        End Sub

    End Class

End Namespace
