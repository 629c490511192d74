' Sets a motor's current position value to a number or expression the user types, with expressions
' evaluated by EquationSolver. The motor is the window's DataContext, while the text box binds to
' NewPosition, which keeps the parsed value in _newPosition. OK applies it, logs old and new
' positions and sets DialogResult.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Media
Imports ZENLETIX.Logging
Imports Zenletix.SpikemarkCore
Imports Zenletix.SpikemarkCore.EquationSolver
Imports System.Runtime.CompilerServices

Public Class ResetPositionDialog
  Implements INotifyPropertyChanged

  Private _motor As Motor

  Private _newPosition As Double

  Public Sub New(ByVal motor As Motor)

    ' This call is required by the designer.
    InitializeComponent()

    ' Add any initialization after the InitializeComponent() call.
    _motor = motor
    _newPosition = _motor.Position.Value
    DataContext = _motor

    txtNewPosition.DataContext = Me
    txtNewPosition.Focus()
    txtNewPosition.SelectAll()

  End Sub

  Public Property NewPosition() As String
    Get
      ' Formats with thousands separators and one or two decimals, e.g. 1234.5 shows as 1,234.5
      ' and 0.123 as 0.12.
      Return String.Format("{0:###,###,##0.0#}", _newPosition)
    End Get
    Set(ByVal Value As String)
      Dim parsedPosition As Double
      Dim workingString As String

      If Double.TryParse(Value, parsedPosition) Then
        _newPosition = parsedPosition
      Else
        workingString = Value
        parsedPosition = EquationSolver.Solve(workingString)
        ' A NaN result means the text could not be evaluated; the previous value is kept and no
        ' change is raised.
        If Double.IsNaN(parsedPosition) Then
          Return
        End If
        _newPosition = parsedPosition
      End If

      NotifyPropertyChanged("NewPosition")
    End Set
  End Property

  Private Sub btnOk_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles btnOk.Click
    ActivityLog.LogInfo("Reset Position Dialog", String.Format("Reset Position Command sent to {0}", DirectCast(DataContext, Stagehand).Name).ToString())
    Dim enteredValue As Double
    Dim prevValue As Double
    
    Try
      ' When the box still matches the formatted NewPosition, the unrounded _newPosition is
      ' applied; otherwise the text is converted directly, and any failure restores the current
      ' position and outlines the box in red.
      If txtNewPosition.Text = NewPosition Then
        enteredValue = _newPosition
      Else
        enteredValue = CDbl(txtNewPosition.Text)
      End If
      
      prevValue = _motor.Position.Value
      _motor.Position.Value = enteredValue
      ActivityLog.LogInfo("Reset Position Dialog", String.Format("Old position: {0} New position: {1}", prevValue, enteredValue).ToString())
    Catch ex As Exception
      txtNewPosition.Text = _motor.Position.Value.ToString("F2")
      txtNewPosition.BorderBrush = Brushes.Red
      Return
    End Try

    DialogResult = True
    Close()
  End Sub

#Region "INotifyPropertyChanged Members"
  Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

  Protected Overridable Sub NotifyPropertyChanged(<CallerMemberName> Optional ByVal propertyName As String = "")
    RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
  End Sub
#End Region

End Class
