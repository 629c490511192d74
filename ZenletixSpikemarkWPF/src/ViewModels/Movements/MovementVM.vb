' Wraps a Movement for display in a sequence step, linking it to the StagehandVM that owns the
' same Stagehand so that tag colour, tag visibility and stagehand name follow changes to that
' stagehand. It turns the editing flag into a border highlight, treats a drop of itself as
' handled, and moves or copies its movement into another sequence step through the step's
' MoveGoableToMe. Deletion goes through DeleteMovementCommand, which is checked before it runs.
Imports System.Collections.Generic
Imports System.Linq
Imports System.Windows
Imports System.Windows.Media
Imports Zenletix.SpikemarkWPF.Commands.CueCommands
Imports Zenletix.SpikemarkWPF.ViewModels.Stagehands
Imports Zenletix.SpikemarkCore.Movements
Imports Zenletix.SpikemarkCore

Namespace ViewModels.Movements
Public Class MovementVM : Inherits BaseSequenceStepChildVM
   ''' <summary>
   ''' Shadows gives this class its own command field, defaulting to a DeleteMovementCommand, which
   ''' the overriding property reads and writes.
   ''' </summary>
   Private Shadows _DeleteCmd As Input.ICommand = New DeleteMovementCommand
   Public Overrides Property DeleteCmd As Input.ICommand
      Get
         Return _DeleteCmd
      End Get
      Set(value As Input.ICommand)
         _DeleteCmd = value
      End Set
   End Property

   Private _StagehandVM As StagehandVM
   Public ReadOnly Property StagehandVM As StagehandVM
      Get
         Return _StagehandVM
      End Get
   End Property

   Private _BackingMovement As Movement
   Public Overridable ReadOnly Property BackingMovement As Movement
      Get
         Return _BackingMovement
      End Get
   End Property


   ' A solid color brush is convenient to use for data binding
   Public ReadOnly Property TagColor() As SolidColorBrush
      Get
         ' Needs a matched StagehandVM; the stagehand's colour string is parsed and a new brush is
         ' built on every read.
         Dim retVal = ColorConverter.ConvertFromString(StagehandVM.StagehandColor)
         Return New SolidColorBrush(CType(retVal, Color))
      End Get
   End Property

   Public ReadOnly Property TagVisibility As Visibility
      Get
         Return StagehandVM.ShowStagehandColor
      End Get
   End Property


   Private _isEditing As Boolean
   Public Overrides Property IsEditing As Boolean
      Get
         Return _isEditing
      End Get
      Set(value As Boolean)
         ' Only a real change raises IsEditing and swaps the border between the selected and the
         ' normal stagehand brush.
         If value <> _isEditing Then
            _isEditing = value
            NotifyPropertyChanged("IsEditing")

            BorderBrush =
               If(_isEditing, DefaultSelectedBrush, DefaultStagehandBorderBrush)
         End If
      End Set
   End Property

   Private _IsMovementVM As Boolean = True
   Public Overrides ReadOnly Property IsMovementVM As Boolean
      Get
         Return _IsMovementVM
      End Get
   End Property


   Public Sub New(ByVal backingMovement As Movement, stagehandSource As IList(Of StagehandVM), pbManager As IPlaybackManager, Optional isReadOnly As Boolean = False)
      MyBase.New(backingMovement, stagehandSource, pbManager, isReadOnly)

      _BackingMovement = backingMovement

      If stagehandSource IsNot Nothing Then
         ' Matches by reference to the movement's Stagehand and takes the first match; with no
         ' match the view model has no stagehand and no handler is attached.
         _StagehandVM = StagehandVMSource.FirstOrDefault(Function(s) s.BackingStagehand Is backingMovement.Stagehand)
         If _StagehandVM IsNot Nothing Then
            AddHandler _StagehandVM.PropertyChanged, AddressOf HandleStagehandVMPropertyChanged
         End If
      End If
   End Sub

   Public Overridable ReadOnly Property StagehandName As String
      Get
         ' Null-conditional access yields Nothing when the movement has no stagehand.
         Return BackingMovement.Stagehand?.Name
      End Get
   End Property


   Public Overrides Sub OnDrop(e As DragEventArgs)
      MyBase.OnDrop(e)

      ' After the base handling, a drop whose data is this same view model is marked handled so
      ' the drop event is not routed further.
      Dim dropSource = e.Data.GetData(ADDABLE_TO_SEQUENCE_STEP_TYPE)
      If dropSource IsNot Nothing AndAlso dropSource Is Me Then
         e.Handled = True
      End If
   End Sub

   Private _SequenceStepVisibility As Visibility = Visibility.Visible
   Public Overridable Property SequenceStepVisibility As Visibility
      Get
         Return _SequenceStepVisibility
      End Get
      Set(value As Visibility)
         _SequenceStepVisibility = value
      End Set
   End Property


   ''' <summary>
   ''' Returns Nothing when there is no backing movement, otherwise this view model, which now
   ''' belongs to the target step.
   ''' </summary>
   Public Overrides Function AddToSequenceStep(sequenceStepVM As SequenceStepVM) As IAddableToSequenceStep
      If BackingMovement Is Nothing Then
         Return Nothing
      End If
      
      ' need to make sure that the movement gets removed from what ever (moving list of movements or a group joint inside a sync move)
      sequenceStepVM.BackingSequenceStep.MoveGoableToMe(BackingMovement)

      Return Me
   End Function

   Public Overrides Function DeleteFromCue(cueVM As CueVM) As Boolean
      Dim cmd = New DeleteMovementCommand
      ' When the command refuses the movement, nothing is deleted and False is returned.
      If cmd.CanExecute(BackingMovement) Then
         cmd.Execute(BackingMovement)
         Return True
      Else
         Return False
      End If
   End Function

   Public Overrides Sub CopyAndAddToSequenceStep(sequenceStepVM As SequenceStepVM)
      If BackingMovement IsNot Nothing Then
         ' Duplicate makes a new movement that goes into the target step while the original stays
         ' where it was.
         Dim newGoable = BackingMovement.Duplicate(Nothing)
         sequenceStepVM.BackingSequenceStep.MoveGoableToMe(newGoable)
      End If
   End Sub


   Protected Overridable Sub HandleStagehandVMPropertyChanged(sender As Object, e As System.ComponentModel.PropertyChangedEventArgs)
      ' Any of these three stagehand properties can change the tag's appearance, so both tag
      ' bindings are refreshed together.
      If e.PropertyName = "StagehandColor" OrElse
         e.PropertyName = "ShowStagehandColor" OrElse
         e.PropertyName = "Tags" Then
         NotifyPropertyChanged("TagColor")
         NotifyPropertyChanged("TagVisibility")
      End If
      If e.PropertyName = "Name" Then
         NotifyPropertyChanged("StagehandName")
      End If
   End Sub

End Class
End Namespace
