' Modal dialog that edits a MotorMovement passed in by the caller. The window exposes the movement
' through a change-notifying Movement property. When OK is clicked it reports success to
' ShowDialog by setting DialogResult.
Imports System.ComponentModel
Imports System.Windows
Imports Zenletix.SpikemarkCore.Movements
Imports System.Runtime.CompilerServices

Public Class PositionIncrementDialog
  Implements INotifyPropertyChanged

  Public Sub New(ByVal move As MotorMovement)

    ' This call is required by the designer.
    InitializeComponent()

    ' Add any initialization after the InitializeComponent() call.
    Movement = move
    ' Binding to the window itself lets XAML paths reach the movement through the Movement
    ' property.
    DataContext = Me
    txtInc.Focus()
  End Sub

  Private _movement As MotorMovement

  Public Property Movement() As MotorMovement
    Get
      Return _movement
    End Get
    Set(ByVal Value As MotorMovement)
      _movement = Value
      NotifyPropertyChanged("Movement")
    End Set
  End Property

  Private Sub btnOk_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles btnOk.Click
    DialogResult = True
    Close()
  End Sub

#Region "INotifyPropertyChanged Members"

  Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged

  Protected Overridable Sub NotifyPropertyChanged(ByVal propName As String)
    RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
  End Sub

#End Region

End Class
