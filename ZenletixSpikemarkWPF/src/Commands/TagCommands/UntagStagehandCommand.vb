Imports ZENLETIX.SpikemarkCore.Auth.Aspects
Imports Zenletix.SpikemarkWPF.ViewModels
Imports Zenletix.SpikemarkWPF.ViewModels.Stagehands

Namespace Commands.TagCommands

    ''' <summary>
    ''' The Untag Stagehand command: takes the selected common tag off every selected stagehand.
    ''' </summary>
    Public Class UntagStagehandCommand
        Inherits BaseTagCommand

        ''' <summary>
        ''' Selection source for this command. CanExecute reads its single SelectedStagehand, while
        ''' SecureExecute walks SelectedStagehands.
        ''' </summary>
        Private ReadOnly _selectedStagehandProvider As IStagehandSelectionManager

        Public Sub New(tagProvider As ISelectedTagProvider, selectedStagehandProvider As IStagehandSelectionManager)
            MyBase.New(tagProvider)
            _selectedStagehandProvider = selectedStagehandProvider
            ' Both providers feed the same handler, so a change from either one re-queries
            ' CanExecute. _tagProvider is already set at this point because MyBase.New has run.
            AddHandler _tagProvider.PropertyChanged, AddressOf HandleProviderPropertyChanged
            AddHandler _selectedStagehandProvider.PropertyChanged, AddressOf HandleProviderPropertyChanged
        End Sub

        Private _Name As String = "Untag Stagehand"
        Protected Overrides ReadOnly Property Name As String
            Get
                Return _Name
            End Get
        End Property

        ''' <summary>
        ''' Needs a common tag and at least one selected stagehand.
        ''' </summary>
        Protected Overrides Function SecureCanExecute(parameter As Object) As Boolean
            ' The check is on SelectedStagehand only. If it is Nothing, the command stays disabled
            ' even when a tag is chosen.
            Return (Me._tagProvider.SelectedCommonTag IsNot Nothing) AndAlso
                (Me._selectedStagehandProvider.SelectedStagehand IsNot Nothing)
        End Function

        <AuthorizationAspect(PermissionName:="Untag Stagehand")>
        Protected Overrides Sub SecureExecute(parameter As Object)
            ZENLETIX.Logging.ActivityLog.LogInfo("Untag Stagehand Command", "Execute")
            ' ToList: untagging may change the selection's view of its tags while the loop runs.
            For Each sh In _selectedStagehandProvider.SelectedStagehands.ToList()
                ' Each stagehand in the snapshot is untagged through TagManager using the common
                ' tag as it stands on that pass. An empty snapshot untags nothing.
                _tagProvider.TagManager.UntagStagehand(_tagProvider.SelectedCommonTag, sh)
            Next
        End Sub

        Private Sub HandleProviderPropertyChanged(sender As Object, e As System.ComponentModel.PropertyChangedEventArgs)
            ' Matching is by property name only, so it does not matter which provider raised the
            ' event. Changes to any other property are ignored.
            If e.PropertyName = NameOf(ISelectedTagProvider.SelectedCommonTag) OrElse e.PropertyName = NameOf(IStagehandSelectionManager.SelectedStagehand) Then
                RaiseCanExecuteChanged(Nothing, Nothing)
            End If
        End Sub

    End Class

End Namespace
