' Turns one numbered output of an Fx stagehand off while the action is active and back on when it
' is deactivated, by setting the matching OutputNActive flag rather than sending a request itself.
' The Stagehand setter admits only Fx values. The Output setter raises change notification and
' marks the action dirty only on a real change.
Imports Zenletix.SpikemarkCore.FxActions
Imports ZENLETIX.Logging

Public Class DisableFXOutputAction
  Inherits AbstractStagehandFxAction
  ''' <summary>
  ''' Output number. Only 1 to 4 take effect; any other value is just logged in ActivatedAction and
  ''' DeactivatedAction.
  ''' </summary>
  Private _output As Integer

  Public Sub New()
    MyBase.New()
  End Sub
  Public Sub New(stagehand As Fx, output As Integer)
    MyBase.New(stagehand)
    _output = output
  End Sub

  Protected Overrides Sub ActivatedAction()
    If MyBase.Stagehand IsNot Nothing Then
      Dim fx As Fx = TryCast(MyBase.Stagehand, Fx)
      If fx IsNot Nothing Then
        ActivityLog.LogInfo(Me, $"Disabling {MyBase.Stagehand.Name} output #{_output}")
        ' Example: _output 3 clears Output3Active, while _output 0 or 5 matches no case, so the
        ' message is logged but no flag changes.
        Select Case _output
          Case 1
            fx.Output1Active = False
          Case 2
            fx.Output2Active = False
          Case 3
            fx.Output3Active = False
          Case 4
            fx.Output4Active = False
        End Select
      End If
    End If
  End Sub

  Protected Overrides Sub DeactivatedAction()
    If MyBase.Stagehand IsNot Nothing Then
      Dim fx As Fx = TryCast(MyBase.Stagehand, Fx)
      If fx IsNot Nothing Then
        ActivityLog.LogInfo(Me, $"Enabling {MyBase.Stagehand.Name} output #{_output}")
        Select Case _output
          Case 1
            fx.Output1Active = True
          Case 2
            fx.Output2Active = True
          Case 3
            fx.Output3Active = True
          Case 4
            fx.Output4Active = True
        End Select
      End If
    End If
  End Sub

  Public Overrides Function ToString() As String
    Dim name As String = If(_stagehand IsNot Nothing, _stagehand.Name, "Nothing")
    Return $"Deactivate StagehandSim: {name}"
  End Function

  Public Property Output As Integer
    Get
      Return _output
    End Get
    Set(ByVal value As Integer)
      If value <> _output Then
        _output = value
        NotifyPropertyChanged("Output")
        IsDirty = True
      End If
    End Set
  End Property

  ''' <summary>
  ''' Reflects the Stagehand to use.
  ''' </summary>
  Public Overrides Property Stagehand As Stagehand
    Get
      Return _stagehand
    End Get
    Set(ByVal value As Stagehand)
      If (Not value Is _stagehand) Then
        ' A value that is not an Fx, Nothing included, is silently ignored, so the stored
        ' stagehand is an Fx for the cast in ActivatedAction.
        If (TypeOf (value) Is Fx) Then
          _stagehand = CType(value, Fx)
          NotifyPropertyChanged("Stagehand")
          IsDirty = True
        End If
      End If
    End Set
  End Property
End Class
