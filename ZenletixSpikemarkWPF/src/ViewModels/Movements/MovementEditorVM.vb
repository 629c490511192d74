' Base editor view model for a movement, keeping the movement view model it was built from and
' that view model's stagehand. It exposes command slots and button visibilities that derived
' editors override; here both buttons are collapsed, the copy and analyze commands stay Nothing,
' and save, cancel and delete do nothing. State changes of the underlying goable are forwarded to
' the delete command so it can refresh whether it may run.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports Zenletix.SpikemarkWPF.Commands.CueCommands
Imports Zenletix.SpikemarkWPF.ViewModels.Stagehands
Imports Zenletix.SpikemarkCore.Movements


Namespace ViewModels.Movements
Public Class MovementEditorVM : Inherits BaseGoableEditorVM
   Private _BackingMovementVM As MovementVM
   Public ReadOnly Property BackingMovementVM As MovementVM
      Get
         Return _BackingMovementVM
      End Get
   End Property

   Public ReadOnly Property BackingMovement As Movement
      Get
         Return BackingMovementVM.BackingMovement
      End Get
   End Property

   Private _BackingStagehandVm As StagehandVM
   Public Overridable ReadOnly Property BackingStagehandVm As StagehandVM
      Get
         Return _BackingStagehandVm
      End Get
   End Property

   Public Sub New(movementVM As MovementVM)
      MyBase.New(movementVM)
      _BackingMovementVM = movementVM
      ' Captured once at construction, so a later change to the movement view model's stagehand is
      ' not picked up here.
      _BackingStagehandVm = BackingMovementVM.StagehandVM
   End Sub


   Private _CopyToGroupCmd As ICommand
   ''' <summary>
   ''' Left Nothing here; a derived editor that shows the copy button is expected to override this
   ''' and supply a command.
   ''' </summary>
   Public Overridable ReadOnly Property CopyToGroupCmd As ICommand
      Get
         Return _CopyToGroupCmd
      End Get
   End Property

   Public Overridable ReadOnly Property ShowCopyToGroupButton As Visibility
      Get
         Return Visibility.Collapsed
      End Get
   End Property

   Private _AnalyzeMovementCmd As ICommand
   Public Overridable ReadOnly Property AnalyzeMovementCmd As ICommand
      Get
         Return _AnalyzeMovementCmd
      End Get
   End Property

   Public Overridable ReadOnly Property ShowAnalyzeMovementButton As Visibility
      Get
         Return Visibility.Collapsed
      End Get
   End Property


   Private _DeleteCmd As ICommand = New DeleteMovementCommand
   Public Overrides Property DeleteCmd As ICommand
      Get
         Return _DeleteCmd
      End Get
      Set(value As ICommand)
         _DeleteCmd = value
      End Set
   End Property

   Public Overrides Sub SaveChanges()
   End Sub

   Public Overrides Sub CancelChanges()
   End Sub

   Public Overrides Sub Delete()
   End Sub

   Protected Overrides Sub HandleGoableStateChanged()
      ' Relies on DeleteCmd still being a DeleteMovementCommand; assigning another command type
      ' through the setter makes this cast throw.
      CType(DeleteCmd, DeleteMovementCommand).MovementStateChanged()
   End Sub

End Class
End Namespace
