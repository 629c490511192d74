' A help window that shows the application's keyboard shortcuts in four groups: workspace,
' stagehand, file and cue. The constructor builds each group once from fixed entries, stores them
' in private fields, and then makes the window its own DataContext so the XAML can bind to the
' four read-only list properties. Pressing Escape anywhere in the window closes it through a
' preview key handler.
Imports System.Windows
Imports System.Windows.Input

Public Class CommandsHelpWindow

    Public Sub New()

        InitializeComponent()
        ' The lists are filled before DataContext is set. The properties raise no change
        ' notification, so bindings made earlier would read Nothing and never refresh.
        _workspaceCommandsList = GetWorkspaceCommandsList()
        _stagehandCommandsList = GetStagehandCommandsList()
        _fileCommandsList = GetFileCommandsList()
        _cueCommandsList = GetCueCommandsList()
        ' Binding paths in the XAML resolve against this window, so they can name the list
        ' properties directly.
        DataContext = Me
        ' PreviewKeyDown tunnels from the window down to the focused control. The window therefore
        ' sees Escape before a child control can handle it.
        AddHandler Me.PreviewKeyDown, AddressOf HandlePreviewKeyDown

    End Sub

#Region "Public Properties"

    ''' <summary>
    ''' Each backing field is assigned only in the constructor. The getter returns that same List
    ''' instance on every call, so anything that changes the list changes what the window shows.
    ''' </summary>
    Private _workspaceCommandsList As List(Of CommandInfo)
    Public ReadOnly Property WorkspaceCommandsList As List(Of CommandInfo)
        Get
            Return _workspaceCommandsList
        End Get
    End Property

    Private _stagehandCommandsList As List(Of CommandInfo)
    Public ReadOnly Property StagehandCommandsList As List(Of CommandInfo)
        Get
            Return _stagehandCommandsList
        End Get
    End Property

    Private _fileCommandsList As List(Of CommandInfo)
    Public ReadOnly Property FileCommandsList As List(Of CommandInfo)
        Get
            Return _fileCommandsList
        End Get
    End Property

    Private _cueCommandsList As List(Of CommandInfo)
    Public ReadOnly Property CueCommandsList As List(Of CommandInfo)
        Get
            Return _cueCommandsList
        End Get
    End Property

#End Region

    Private Function GetWorkspaceCommandsList() As List(Of CommandInfo)

        ' The KeyCombo text is display only and binds no key. Entries keep the order written here,
        ' so the help table lists them in this order.
        Return New List(Of CommandInfo) From {
            New CommandInfo() With {.Command = "Add Log Entry", .KeyCombo = "F8", .Action = "Add an entry into the log for troubleshooting later"},
            New CommandInfo() With {.Command = "Switch to Cue Workspace", .KeyCombo = "F9", .Action = "Switch to the Cue Workspace"},
            New CommandInfo() With {.Command = "Switch to Jog Workspace", .KeyCombo = "F10", .Action = "Switch to the Jog Workspace"},
            New CommandInfo() With {.Command = "Switch To Preset Workspace", .KeyCombo = "F11", .Action = "Switch to the preset workspace"}
        }

    End Function

    Private Function GetStagehandCommandsList() As List(Of CommandInfo)

        ' Combos are written as lower-case modifiers joined by " + " and then the key, for example
        ' "ctrl + shift + T". New entries should follow that form so the table stays consistent.
        Return New List(Of CommandInfo) From {
            New CommandInfo() With {.Command = "Connect All", .KeyCombo = "ctrl + shift + T", .Action = "Connect to all Stagehands"},
            New CommandInfo() With {.Command = "Disconnect All", .KeyCombo = "alt + shift + T", .Action = "Disconnect from all Stagehands"},
            New CommandInfo() With {.Command = "Connect", .KeyCombo = "ctrl + T", .Action = "Connect to the selected Stagehand"},
            New CommandInfo() With {.Command = "Disconnect", .KeyCombo = "alt + T", .Action = "Disconnect from the selected Stagehand"},
            New CommandInfo() With {.Command = "Add Motor", .KeyCombo = "ctrl + M", .Action = "Add a new motor to the show"},
            New CommandInfo() With {.Command = "Add FX", .KeyCombo = "ctrl + F", .Action = "Add a new FX to the show"},
            New CommandInfo() With {.Command = "Duplicate Stagehand", .KeyCombo = "alt + 1", .Action = "Duplicate the selected Stagehand"},
            New CommandInfo() With {.Command = "Reset Drive", .KeyCombo = "alt + R", .Action = "Reset the drive of all the selected Stagehands"}
        }

    End Function

    Private Function GetFileCommandsList() As List(Of CommandInfo)

        Return New List(Of CommandInfo) From {
            New CommandInfo() With {.Command = "New Show", .KeyCombo = "ctrl + N", .Action = "Create a new show file"},
            New CommandInfo() With {.Command = "Open Show", .KeyCombo = "ctrl + O", .Action = "Open a show file"},
            New CommandInfo() With {.Command = "Save Show", .KeyCombo = "ctrl + S", .Action = "Save the show file"},
            New CommandInfo() With {.Command = "Exit", .KeyCombo = "alt + F4", .Action = "Close Spikemark"},
            New CommandInfo() With {.Command = "New From Show", .KeyCombo = "ctrl + shift + N", .Action = "Create a new show file and import all the Stagehands from a target file"},
            New CommandInfo() With {.Command = "Print", .KeyCombo = "ctrl + P", .Action = "Print the show file"}
        }

    End Function

    Private Function GetCueCommandsList() As List(Of CommandInfo)

        Return New List(Of CommandInfo) From {
            New CommandInfo() With {.Command = "Add Cue", .KeyCombo = "ctrl + U", .Action = "Create a new empty cue"},
            New CommandInfo() With {.Command = "Jump To Cue", .KeyCombo = "F4", .Action = "Load a given cue"},
            New CommandInfo() With {.Command = "Next Cue", .KeyCombo = "F3", .Action = "Load the next cue in the cue list"},
            New CommandInfo() With {.Command = "Previous Cue", .KeyCombo = "F2", .Action = "Load the previous cue from the cue list"},
            New CommandInfo() With {.Command = "Soft Stop", .KeyCombo = "F6", .Action = "Soft stop motion"},
            New CommandInfo() With {.Command = "Run Cue", .KeyCombo = "F5", .Action = "Run the loaded cue"}
        }

    End Function

    Private Sub HandlePreviewKeyDown(sender As Object, e As KeyEventArgs)
        ' Only Escape is acted on. The event is not marked handled, so every other key continues
        ' to the focused control as usual.
        If e.Key = Key.Escape Then
            Me.Close()
        End If
    End Sub

    ''' <summary>
    ''' A plain holder for one row of the help table. It uses public properties rather than fields
    ''' because WPF binding reads only properties, and it sends no change notifications.
    ''' </summary>
    Public Class CommandInfo
        Public Property Command As String
        Public Property KeyCombo As String
        Public Property Action As String
    End Class

End Class
