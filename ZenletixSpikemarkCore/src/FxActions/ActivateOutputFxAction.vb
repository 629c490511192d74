' Sends an enable request for one output over its own Fx's connection when activated and a disable
' request when deactivated, using the Fx from the constructor rather than the base Stagehand.
Namespace FxActions
Public Class ActivateOutputFxAction
  Inherits AbstractStagehandFxAction
  Private _output As Integer
  Private _fx As Fx

  Public Sub New(ByVal stagehand As Fx)
    MyBase.New()
    _fx = stagehand
  End Sub

  Public Sub New(ByVal stagehand As Fx, ByVal out As Integer)
    _fx = stagehand
    Output = out
  End Sub

  ''' <summary>
  ''' Sets the field directly, so unlike the two-argument form no change notification is raised and
  ''' IsDirty is not set.
  ''' </summary>
  Public Sub New(ByVal stagehand As Fx, ByVal out As Integer, ByVal xml As Boolean)
    _fx = stagehand
    _output = out
  End Sub

  Protected Overrides Sub ActivatedAction()
    ' A nonzero Integer counts as True, so output 0 sends nothing, while output 2 sends the enable
    ' opcode, a comma and 2.
    If _output Then
      _fx.Connection.IssueRequestNow($"{FxOpcodes.ENABLE_OUTPUT},{_output}")
    End If
  End Sub
  Protected Overrides Sub DeactivatedAction()
    If _output Then
      _fx.Connection.IssueRequestNow($"{FxOpcodes.DISABLE_OUTPUT},{_output}")
    End If
  End Sub

  Public Property Output As Integer
    Get
      Return _output
    End Get
    Set(ByVal value As Integer)
      If value <> _output Then
        _output = value
        MyBase.NotifyPropertyChanged("Output")
        MyBase.IsDirty = True
      End If
    End Set
  End Property
  Public ReadOnly Property Fx As Fx
    Get
      Return _fx
    End Get
  End Property
End Class
End Namespace
