' Motor movement view model for one member of a synchronous group, keeping the group view model it
' belongs to and pasting through a command typed to this class.
Imports System.Collections.Generic
Imports System.Windows
Imports Zenletix.SpikemarkWPF.Commands.CueCommands
Imports Zenletix.SpikemarkWPF.ViewModels.Stagehands
Imports Zenletix.SpikemarkCore
Imports Zenletix.SpikemarkCore.Movements

Namespace ViewModels.Movements
Public Class SynchronousGroupChildMovementVM : Inherits MotorMovementVM
   ''' <summary>
   ''' Field initializers run after MyBase.New returns, so this paste command exists only once the
   ''' base constructor has finished.
   ''' </summary>
   Private Shadows _PasteCmd As Input.ICommand = New PasteSameGoableCommand(Of SynchronousGroupChildMovementVM)(Me)
   Public Overrides Property PasteCmd As Input.ICommand
      Get
         Return _PasteCmd
      End Get
      Set(value As Input.ICommand)
         _PasteCmd = value
      End Set
   End Property

   ''' <summary>
   ''' Set once in the constructor and read-only afterwards, so a child stays tied to the group it
   ''' was created for.
   ''' </summary>
   Public ReadOnly ParentMovement As SynchronousGroupMovementVM

   Public Sub New(grpMove As SynchronousGroupMovementVM, movement As MotorMovement, stagehandSource As IList(Of StagehandVM), pbManager As IPlaybackManager, Optional isReadOnly As Boolean = False)
      MyBase.New(movement, stagehandSource, pbManager, isReadOnly)
      ParentMovement = grpMove
   End Sub

End Class
End Namespace
