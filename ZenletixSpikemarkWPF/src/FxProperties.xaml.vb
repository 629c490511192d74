' Holds the services a panel with four effect-output buttons works with, and turns pressing and
' releasing those buttons into enable and disable commands. The constructor creates the designer's
' controls first. It then stores an authorization provider, a StagehandCommands set, a stagehand
' manager and a cue manager through setters that raise PropertyChanged only when the reference
' changes. Each button handler passes its own fixed output number, 1 to 4, to EnableFXOutput on
' mouse down and to DisableFXOutput on mouse up, so an output is enabled only between press and
' release. Both helpers go through StagehandCommands, which must be set before any button event
' arrives.
Imports System.ComponentModel
Imports System.Windows.Input
Imports Zenletix.SpikemarkCore
Imports Zenletix.SpikemarkWPF.Commands.StagehandCommands
Imports Zenletix.SpikemarkWPF.ViewModels
Imports System.Runtime.CompilerServices

Public Class FxProperties : Implements INotifyPropertyChanged

    Public Sub New(ByVal authProvider As IAuthorizationProvider, ByVal stagehandCommands As StagehandCommands,
               ByVal stagehandProvider As IStagehandManager, ByVal cueProvider As ICueManager)
        ' This call is required by the designer.
        InitializeComponent()
        ' Assigning through the properties rather than the fields raises PropertyChanged once for
        ' each argument that is not Nothing, because every backing field starts as Nothing; an
        ' argument of Nothing makes ReferenceEquals true and raises nothing.
        Me.AuthProvider = authProvider
        Me.StagehandCommands = stagehandCommands
        Me.StagehandProvider = stagehandProvider
        Me.CueProvider = cueProvider
    End Sub

    Public Property AuthProvider As IAuthorizationProvider
        Get
            Return Me._authProvider
        End Get
        Set(ByVal value As IAuthorizationProvider)
            ' The comparison is by reference, so assigning the same instance again is silent,
            ' while a different instance that compares equal still raises the event.
            If Object.ReferenceEquals(Me._authProvider, value) = False Then
                Me._authProvider = value
                Me.NotifyPropertyChanged("AuthProvider")
            End If
        End Set
    End Property
    Private _authProvider As IAuthorizationProvider

    Public Property StagehandCommands As StagehandCommands
        Get
            Return Me._stagehandCommands
        End Get
        Set(value As StagehandCommands)
            If Object.ReferenceEquals(Me._stagehandCommands, value) = False Then
                Me._stagehandCommands = value
                ' With no argument, CallerMemberName fills in "StagehandCommands", the name of the
                ' property whose setter makes the call.
                Me.NotifyPropertyChanged()
            End If
        End Set
    End Property
    Private _stagehandCommands As StagehandCommands

    Public Property StagehandProvider As IStagehandManager
        Get
            Return Me._stagehandProvider
        End Get
        Set(value As IStagehandManager)
            If Object.ReferenceEquals(Me._stagehandProvider, value) = False Then
                Me._stagehandProvider = value
                Me.NotifyPropertyChanged()
            End If
        End Set
    End Property
    Private _stagehandProvider As IStagehandManager

    Public Property CueProvider As ICueManager
        Get
            Return Me._cueProvider
        End Get
        Set(value As ICueManager)
            If Object.ReferenceEquals(Me._cueProvider, value) = False Then
                Me._cueProvider = value
                Me.NotifyPropertyChanged()
            End If
        End Set
    End Property
    Private _cueProvider As ICueManager

#Region "FxOutput: Enable/Disable Output"
    'Enable the Fx Output
    Private Sub EnableFXOutput(ByVal outputNumber As Integer)
        ' CanExecute is checked before Execute; when it returns False the press is dropped, with
        ' nothing queued or retried.
        If StagehandCommands.EnableFxOutputCmd.CanExecute(Nothing) Then
            StagehandCommands.EnableFxOutputCmd.Execute(outputNumber)
        End If
    End Sub

    'Disable the Fx Output
    Private Sub DisableFXOutput(ByVal outputNumber As Integer)
        ' Release uses the same guard, so if the disable command cannot run at release time, no
        ' disable is sent for that output.
        If StagehandCommands.DisableFxOutputCmd.CanExecute(Nothing) Then
            StagehandCommands.DisableFxOutputCmd.Execute(outputNumber)
        End If
    End Sub

    ''' <summary>
    ''' For example, pressing button 2 sends 2 to the enable command, and releasing it sends 2 to
    ''' the disable command.
    ''' </summary>
    Private Sub btnOut1_MouseDown(sender As Object, e As MouseButtonEventArgs)
        EnableFXOutput(1)
    End Sub

    Private Sub btnOut1_MouseUp(sender As Object, e As MouseButtonEventArgs)
        DisableFXOutput(1)
    End Sub

    Private Sub btnOut2_MouseDown(sender As Object, e As MouseButtonEventArgs)
        EnableFXOutput(2)
    End Sub

    Private Sub btnOut2_MouseUp(sender As Object, e As MouseButtonEventArgs)
        DisableFXOutput(2)
    End Sub

    Private Sub btnOut3_MouseDown(sender As Object, e As MouseButtonEventArgs)
        EnableFXOutput(3)
    End Sub

    Private Sub btnOut3_MouseUp(sender As Object, e As MouseButtonEventArgs)
        DisableFXOutput(3)
    End Sub

    Private Sub btnOut4_MouseDown(sender As Object, e As MouseButtonEventArgs)
        EnableFXOutput(4)
    End Sub

    Private Sub btnOut4_MouseUp(sender As Object, e As MouseButtonEventArgs)
        DisableFXOutput(4)
    End Sub
#End Region

#Region "INotifyPropertyChanged"
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    ' NotifyPropertyChanged will raise the PropertyChanged event passing the
    ' source property that is being updated.
    Protected Overridable Sub NotifyPropertyChanged(<CallerMemberName> Optional propertyName As String = "")
        ' Me is the sender and the property name is the only payload; if no handler is attached,
        ' RaiseEvent does nothing.
        RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propertyName))
    End Sub
#End Region
End Class
