' Supplies a cues list view model with its commands, filterable cue source and authorization
' provider.
Imports Zenletix.SpikemarkCore
Imports Zenletix.SpikemarkWPF.Commands.CueCommands

Namespace Models

	Public Interface ICuesListViewModelSource

		Property CueCommands As CueCommands

        Property CueSource As FilterableCues

		Property AuthProvider As IAuthorizationProvider

    End Interface

End Namespace
