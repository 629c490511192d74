' Groups the five tag-related commands so a view can bind to one object. Each command is created
' against the current selected-tag provider, and the tagging and untagging commands also get the
' stagehand selection provider. UpdateCommands swaps in new providers and rebuilds every command.
' Each rebuild raises a property change for every command property, so bindings fetch the new
' instances instead of keeping the old ones.
Imports Zenletix.SpikemarkWPF.ViewModels
Imports Zenletix.SpikemarkWPF.Commands.TagCommands
Imports Zenletix.SpikemarkWPF.ViewModels.Stagehands
Namespace Commands.TagCommands

    ''' <summary>
    ''' The commands for various tag actions
    ''' </summary>
    Public Class TagCommands
        Inherits BaseViewModel

        ''' <summary>
        ''' Both providers are kept only so BuildCommands can pass them on. Replacing them has no
        ''' effect on existing commands until BuildCommands runs again.
        ''' </summary>
        Private _tagProvider As ISelectedTagProvider
        Private _selectedStagehandProvider As IStagehandSelectionManager

#Region " - Command Properties - "

        Private _addTagCommand As System.Windows.Input.ICommand
        Public ReadOnly Property AddTag As System.Windows.Input.ICommand
            Get
                Return _addTagCommand
            End Get
        End Property

        Private _editTagCommand As System.Windows.Input.ICommand
        Public ReadOnly Property EditTag As System.Windows.Input.ICommand
            Get
                Return _editTagCommand
            End Get
        End Property

        Private _deleteTagCommand As System.Windows.Input.ICommand
        Public ReadOnly Property DeleteTag As System.Windows.Input.ICommand
            Get
                Return _deleteTagCommand
            End Get
        End Property

        Private _tagStagehandCommand As System.Windows.Input.ICommand
        Public ReadOnly Property TagStagehand As System.Windows.Input.ICommand
            Get
                Return _tagStagehandCommand
            End Get
        End Property

        Private _untagStagehandCommand As System.Windows.Input.ICommand
        Public ReadOnly Property UntagStagehand As System.Windows.Input.ICommand
            Get
                Return _untagStagehandCommand
            End Get
        End Property

#End Region

        Public Sub New(tagProvider As ISelectedTagProvider, selectedStagehandProvider As IStagehandSelectionManager)
            ' False is passed as the base view model's read-only flag.
            MyBase.New(False)
            _tagProvider = tagProvider
            _selectedStagehandProvider = selectedStagehandProvider
            BuildCommands()
        End Sub

        ''' <summary> Update the commands whenever the selected filter tag changes. </summary>
        Public Sub UpdateCommands(tagProvider As ISelectedTagProvider, selectedStagehandProvider As IStagehandSelectionManager)
            _tagProvider = tagProvider
            _selectedStagehandProvider = selectedStagehandProvider
            ' Existing command instances are not reused; each rebuild produces new objects wired
            ' to the new providers.
            BuildCommands()
        End Sub

        ''' <summary> Build the commands all at once so they are all consistent. </summary>
        Private Sub BuildCommands()

            _addTagCommand = New AddTagCommand(_tagProvider)
            _editTagCommand = New EditTagCommand(_tagProvider)
            _deleteTagCommand = New DeleteTagCommand(_tagProvider)
            _tagStagehandCommand = New TagStagehandCommand(_tagProvider, _selectedStagehandProvider)
            _untagStagehandCommand = New UntagStagehandCommand(_tagProvider, _selectedStagehandProvider)

            ' The notifications run only after all five fields are assigned, so a binding that
            ' reacts to the first one already sees the full new set. NameOf ties each name to its
            ' public property rather than the private field.
            NotifyPropertyChanged(NameOf(AddTag))
            NotifyPropertyChanged(NameOf(EditTag))
            NotifyPropertyChanged(NameOf(DeleteTag))
            NotifyPropertyChanged(NameOf(TagStagehand))
            NotifyPropertyChanged(NameOf(UntagStagehand))
        End Sub

    End Class

End Namespace
