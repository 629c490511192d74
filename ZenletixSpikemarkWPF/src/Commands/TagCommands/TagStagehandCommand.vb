' Adds the selected tag to every selected stagehand through the tag manager, with one call per
' stagehand. A single handler watches both the tag provider and the stagehand selection provider.
' A change to either the selected tag or the selected stagehand re-raises the can-execute
' notification.
Imports ZENLETIX.SpikemarkCore.Auth.Aspects
Imports Zenletix.SpikemarkWPF.ViewModels
Imports Zenletix.SpikemarkWPF.ViewModels.Stagehands

Namespace Commands.TagCommands

    ''' <summary>
    ''' The Tag Stagehand command
    ''' </summary>
    Public Class TagStagehandCommand
        Inherits BaseTagCommand

        Private ReadOnly _selectedStagehandProvider As IStagehandSelectionManager

        ''' <exception cref="ArgumentNullException">If the tagProvider is null</exception>
        Public Sub New(tagProvider As ISelectedTagProvider, selectedStagehandProvider As IStagehandSelectionManager)
            MyBase.New(tagProvider)
            _selectedStagehandProvider = selectedStagehandProvider
            AddHandler _tagProvider.PropertyChanged, AddressOf HandleProviderPropertyChanged
            AddHandler _selectedStagehandProvider.PropertyChanged, AddressOf HandleProviderPropertyChanged
        End Sub

        Private _Name As String = "Tag Stagehand"
        Protected Overrides ReadOnly Property Name As String
            Get
                Return _Name
            End Get
        End Property

        ''' <summary>
        ''' Three conditions must all hold: a tag is selected, a single selected stagehand exists,
        ''' and none of the selected stagehands has a parent. For example, if one stagehand in the
        ''' selection has HasParent True, the command is disabled even when the others have no
        ''' parent.
        ''' </summary>
        Protected Overrides Function SecureCanExecute(parameter As Object) As Boolean
            ' can assign if we have a tag because the list of stagehands is always going to have one, atleast
            Return (Me._tagProvider.SelectedExistingTag IsNot Nothing) AndAlso
                (Me._selectedStagehandProvider.SelectedStagehand IsNot Nothing) AndAlso
                (Not _selectedStagehandProvider.SelectedStagehands.ToList().Any(Function(x) x.HasParent))
        End Function

        <AuthorizationAspect(PermissionName:="Tag Stagehand")>
        Protected Overrides Sub SecureExecute(parameter As Object)
            ZENLETIX.Logging.ActivityLog.LogInfo("Tag Stagehand Command", "Execute")
            ' Each stagehand is tagged individually, in the order the selection enumerates them.
            For Each sh In _selectedStagehandProvider.SelectedStagehands
                _tagProvider.TagManager.TagStagehand(_tagProvider.SelectedExistingTag, sh)
            Next
        End Sub

        ''' <summary> Handle property changes from the tag provider </summary>
        Private Sub HandleProviderPropertyChanged(sender As Object, e As System.ComponentModel.PropertyChangedEventArgs)
            ' Only these two property names trigger a re-check. Other property changes from either
            ' provider are ignored.
            If e.PropertyName = NameOf(ISelectedTagProvider.SelectedExistingTag) OrElse e.PropertyName = NameOf(IStagehandSelectionManager.SelectedStagehand) Then
                RaiseCanExecuteChanged(Nothing, Nothing)
            End If
        End Sub

    End Class

End Namespace
