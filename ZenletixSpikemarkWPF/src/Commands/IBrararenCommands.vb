Imports System.Windows.Input

Namespace Commands
	''' <summary>
	''' The Showstopper invokes RunCueCmd, SoftStopCmd, NextCueCmd, PrevCueCmd and JumpToCueCmd with
	''' a Nothing parameter, and it calls CanExecute(Nothing) first. Those implementations must
	''' accept a null parameter and use CanExecute to refuse a button press when the action is not
	''' allowed.
	''' </summary>
	Public Interface IBrararenCommands
#Region "File Menu"
		Property ExitCmd As ICommand

		''' <summary>
		''' the save command is disabled after the show has been saved
		''' it is enabled when a change is made (and a file is loaded)
		''' </summary>
		Property SaveCmd As ICommand

		''' <summary>
		''' save file (i.e. configuration)
		''' </summary>
		Property SaveAsCmd As ICommand

		''' <summary>
		''' command to create a new file
		''' </summary>
		Property NewCmd As ICommand

		''' <summary>
		''' open existing file
		''' </summary>
		Property OpenCmd As ICommand

		''' <summary>
		''' print command
		''' </summary>
		Property PrintCmd As ICommand

		''' <summary>
		''' open a window with the logged items
		''' </summary>
		Property LogCmd As ICommand
#End Region

#Region "Stagehand Menu"
		''' <summary>
		''' Export set of motors to XML
		''' </summary>
		Property ExportMotorCmd As ICommand

		''' <summary>
		''' Import motors from XML
		''' </summary>
		Property ImportMotorCmd As ICommand

		''' <summary>
		''' Command to add a motor stagehand
		''' </summary>
		Property AddMotorCmd As ICommand

		''' <summary>
		''' remove a stagehand from the show
		''' </summary>
		Property RemoveStagehandCmd As ICommand

		Property AddFxCmd As ICommand

#End Region

#Region "Fx menu"
		'''<summary>
		''' connect a single stagehand
		''' </summary>
		Property ConnectCmd As ICommand

		''' <summary>
		''' connect all stagehands
		''' </summary>
		Property ConnectAllCmd As ICommand

		''' <summary>
		''' Disconnect all stagehands
		''' </summary>
		Property DisconnectAllCmd As ICommand

#End Region
#Region "Cue menu"
		''' <summary>
		''' Add a cue to a show
		''' </summary>
		Property AddCueCmd As ICommand

		''' <summary>
		''' Remove a cue from the show
		''' </summary>
		Property RemoveCueCmd As ICommand

		''' <summary>
		''' jump directly to a cue from the cue menu
		''' </summary>
		Property JumpToCueCmd As ICommand

		''' <summary>
		''' Go to the next cue
		''' </summary>
		Property NextCueCmd As ICommand

		''' <summary>
		''' go to the previous cue
		''' </summary>
		Property PrevCueCmd As ICommand

		''' <summary>
		''' stop a cue that is currently "running"
		''' </summary>
		Property SoftStopCmd As ICommand

		''' <summary>
		''' "run" a cue if idle
		''' </summary>
		Property RunCueCmd As ICommand

		''' <summary>
		''' duplicate a cue
		''' </summary>
		Property DuplicateCueCmd As ICommand
#End Region

#Region "Preview"
		Property RestoreCueCmd As ICommand
		Property UnloadCurrentCueCmd As ICommand
#End Region
#Region "Library"
		Property AddLibraryMachineCmd As ICommand
#End Region

		Property UpdateMotorFirmwareCmd As ICommand

		Property AddUdpMessengerCmd As ICommand

		Property AddOscMessengerCmd As ICommand

		Property AddModbusEffectCmd As ICommand

		''' <summary>
		''' Move a child motor of a group CUE to a particular position
		''' </summary>
		Property LoadGroupChildCmd As ICommand

		''' <summary>
		''' Move a child motor of a group TESTING to a particular position
		''' </summary>
		Property RunGroupChildCmd As ICommand

		Property DeleteMotorFromGroupAndWorldCmd As ICommand

		Property RemoveMotorFromGroupCmd As ICommand

		Property ImportStagehandsCmd As ICommand

		Property AddPresetCmd As ICommand

		Property EditPresetCmd As ICommand

		Property DeletePresetCmd As ICommand

		Property IncrementGroupChildCmd As ICommand

		Property ToggleActivationOfChildMotor As ICommand

		Property MoveChildMotorToPosition As ICommand

		Property AddMotorToGroup As ICommand

		Property MoveMotorToPosition As ICommand

		Property ToggleActive As ICommand

		Property DuplicateStagehand As ICommand
	End Interface
End Namespace
