' Opens a modal tag window on the selected tag, then keeps or undoes the edits depending on how
' the dialog closes. Availability follows the same rule as deletion: a tag must be selected and it
' must not be the all-stagehands tag. That rule is re-checked whenever the provider reports a new
' selection.
Imports ZENLETIX.SpikemarkCore.Auth.Aspects
Imports Zenletix.SpikemarkWPF.ViewModels

Namespace Commands.TagCommands

    ''' <summary>
    ''' The Edit Tag command
    ''' </summary>
    Public Class EditTagCommand
        Inherits BaseTagCommand

        ''' <exception cref="ArgumentNullException">If the tagProvider is null</exception>
        Public Sub New(tagProvider As ISelectedTagProvider)
            MyBase.New(tagProvider)
            AddHandler _tagProvider.PropertyChanged, AddressOf HandleTagProviderPropertyChanged
        End Sub

        Private _Name As String = "Edit Tag"
        Protected Overrides ReadOnly Property Name As String
            Get
                Return _Name
            End Get
        End Property

        Protected Overrides Function SecureCanExecute(parameter As Object) As Boolean
            Return (Me._tagProvider.SelectedExistingTag IsNot Nothing) AndAlso (Me._tagProvider.SelectedExistingTag IsNot Me._tagProvider.TagManager.AllStagehandsTag)
        End Function

        <AuthorizationAspect(PermissionName:="Edit Tag")>
        Protected Overrides Sub SecureExecute(parameter As Object)
            ' The color and name are captured before the dialog opens because the window is given
            ' the live tag object, so its edits land on the tag immediately.
            Dim color = _tagProvider.SelectedExistingTag.Color
            Dim tagName = _tagProvider.SelectedExistingTag.Name
            Dim tagWin As New TagWindow(_tagProvider.SelectedExistingTag)
            tagWin.Owner = My.Application.MainWindow
            tagWin.WindowStartupLocation = System.Windows.WindowStartupLocation.CenterOwner
            Dim result = tagWin.ShowDialog

            ' ShowDialog returns a nullable Boolean, and GetValueOrDefault turns Nothing into
            ' False. A dialog that closes with False or Nothing therefore restores both saved
            ' values, and only True keeps the edits.
            If Not result.GetValueOrDefault() Then
                _tagProvider.SelectedExistingTag.Color = color
                _tagProvider.SelectedExistingTag.Name = tagName
            End If
        End Sub

        ''' <summary> Handle property changes from the tag provider </summary>
        Private Sub HandleTagProviderPropertyChanged(sender As Object, e As System.ComponentModel.PropertyChangedEventArgs)
            If e.PropertyName = NameOf(ISelectedTagProvider.SelectedExistingTag) Then
                RaiseCanExecuteChanged(Nothing, Nothing)
            End If
        End Sub

    End Class

End Namespace
