Imports System.Windows.Input

Namespace Commands
    ''' <summary>
    ''' Holds one shared instance of each command. Commands call each other through it, for example
    ''' Open and New reach SaveCmd, SaveAsCmd and ConnectAllCmd.
    ''' </summary>
    Public Class BrararenCommands

    	''' <summary>
    	''' Creating this instance runs every field initializer below. NextCueCommand and
    	''' PrevCueCommand subscribe to Show.Instance in their constructors, so Show.Instance must
    	''' be usable before BrararenCommands is first touched.
    	''' </summary>
    	Public Shared Instance As BrararenCommands = New BrararenCommands()
    	Public NewCmd As ICommand = New Zenletix.SpikemarkWPF.Commands.NewCommand()
    	Public OpenCmd As ICommand = New Zenletix.SpikemarkWPF.Commands.OpenCommand()
        Public SaveCmd As ICommand = New Zenletix.SpikemarkWPF.Commands.SaveCommand()
        Public SaveToDropBoxCommand As ICommand = New Zenletix.SpikemarkWPF.Commands.SaveToDropBoxCommand()
        Public SaveAsCmd As ICommand = New Zenletix.SpikemarkWPF.Commands.SaveAsCommand
        Public ImportCueCmd As ICommand = New Zenletix.SpikemarkWPF.Commands.ImportCueCommand()
        Public ImportMotorCmd As ICommand = New Zenletix.SpikemarkWPF.Commands.ImportMotorCommand()
        Public ExportMotorCmd As ICommand = New Zenletix.SpikemarkWPF.Commands.ExportMotorCommand()
        Public ConnectAllCmd As ICommand = New Zenletix.SpikemarkWPF.Commands.ConnectAllCommand()
        Public ConnectAllCueCmd As ICommand = New Zenletix.SpikemarkWPF.Commands.ConnectAllCueCommand()
        Public DisconnectAllCmd As ICommand = New Zenletix.SpikemarkWPF.Commands.DisconnectAllCommand()
        Public DisconnectAllCueCmd As ICommand = New Zenletix.SpikemarkWPF.Commands.DisconnectAllCueCommand()
        Public ReloadCmd As ICommand = New Zenletix.SpikemarkWPF.Commands.ReloadCommand()
        Public NextCueCmd As ICommand = New Zenletix.SpikemarkWPF.Commands.NextCueCommand()
        Public PrevCueCmd As ICommand = New Zenletix.SpikemarkWPF.Commands.PrevCueCommand()
        Public JumpToCueCmd As ICommand = New Zenletix.SpikemarkWPF.Commands.JumpToCueCommand()
    	Public ResetPSNCmd As ICommand = New Zenletix.SpikemarkWPF.Commands.ResetPSN()
    	Public ShowBuildLogicCommand As ICommand = New Zenletix.SpikemarkWPF.Commands.ShowBuildLogicCommand()
    	
    End Class
End Namespace
