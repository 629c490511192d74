Imports System.Windows.Input
Imports Zenletix.SpikemarkCore.Movements
Imports Zenletix.SpikemarkCore.Stagehand
Imports Zenletix.SpikemarkCore
Imports Zenletix.SpikemarkWPF.ViewModels.Stagehands
Imports Zenletix.SpikemarkWPF.Commands.CueCommands

Namespace ViewModels.Movements
''' <summary>
''' Shows whether a coil-write movement sets its coil on or off.
''' </summary>
Public Class ModbusWriteCoilMovementVM
    Inherits MovementVM

    Private Const MODBUS_ON_WORD As String = "ACTIVATES"
    Private Const MODBUS_OFF_WORD As String = "CLEARS"

    ''' <summary>
    ''' The same ARGB strings as the effects view's on and off colours, so both views show activated
    ''' and cleared outputs alike.
    ''' </summary>
    Private Const MODBUS_ON_COLOR As String = "#FFA0D68A"
    Private Const MODBUS_OFF_COLOR As String = "#FFE6594F"

    Private _PasteCmd As ICommand
    Private _BackingModbusWriteCoilMovement As ModbusWriteCoilMovement
#Region "Constructor"

    ''' <summary>
    ''' Only Position changes are watched, because both display properties derive from it.
    ''' </summary>
    Public Sub New(ByVal movement As ModbusWriteCoilMovement, ByVal stagehandSource As IList(Of StagehandVM),
                   ByVal pbManager As IPlaybackManager, Optional ByVal isReadOnly As Boolean = False)
        ' The base constructor runs first, so the base type receives the movement before the paste
        ' command and backing field are set.
        MyBase.New(movement, stagehandSource, pbManager, isReadOnly)
        PasteCmd = New PasteSameGoableCommand(Of ModbusWriteCoilMovementVM)(Me)
        _BackingModbusWriteCoilMovement = movement

        ' The subscription keeps this view model reachable for as long as the movement lives, and
        ' it is attached only after the backing field is set, because the handler reads through
        ' it.
        AddHandler BackingModbusWriteCoilMovement.PropertyChanged, AddressOf HandleBackingModbusMovePropertyChanged


    End Sub

#End Region

    Public Overrides Property PasteCmd As ICommand
        Get
            Return _PasteCmd
        End Get
        Set(ByVal value As ICommand)
            _PasteCmd = value
        End Set
    End Property

    Public ReadOnly Property BackingModbusWriteCoilMovement As ModbusWriteCoilMovement
        Get
            Return _BackingModbusWriteCoilMovement
        End Get
    End Property

    Public ReadOnly Property Position As ModbusWriteCoilSpike
        Get
            ' Read fresh on every call with no caching, so once the movement reports a new
            ' Position, every display property reflects the new spike.
            Return BackingModbusWriteCoilMovement.Position
        End Get

    End Property

#Region "Display Properties"
    ''' <summary>
    ''' Only SwitchState.Activated reads "ACTIVATES". Every other state reads "CLEARS".
    ''' </summary>
    Public ReadOnly Property DirectionLabel As String
        Get
            ' For example, an Output of SwitchState.Clear, or any state other than Activated,
            ' reads "CLEARS".
            If Position.Output = SwitchState.Activated Then
                Return MODBUS_ON_WORD
            Else
                Return MODBUS_OFF_WORD
            End If
        End Get
    End Property

    Public ReadOnly Property DirectionColor As String
        Get
            ' Tests the same condition as DirectionLabel rather than reading the label, so the two
            ' agree only while both checks stay identical.
            If Position.Output = SwitchState.Activated Then
                Return MODBUS_ON_COLOR
            Else
                Return MODBUS_OFF_COLOR
            End If
        End Get
    End Property

    ''' <summary>
    ''' A fixed value that is never raised as changed, because it cannot change.
    ''' </summary>
    Private _ActionLabel As String = "trigger"
    Public ReadOnly Property ActionLabel() As String
        Get
            Return _ActionLabel
        End Get
    End Property

#End Region

    ' create an editor corresponding to the current view model type
    Public Overrides Function GetEditorVM() As BaseGoableEditorVM
        ' The editor is handed this view model, not the bare movement.
        Return New ModbusWriteCoilMovementEditorVM(Me)
    End Function

#Region "Update"

    Private Sub HandleBackingModbusMovePropertyChanged(ByVal sender As Object, ByVal e As System.ComponentModel.PropertyChangedEventArgs)
        ' Movement changes under any other property name are ignored, so the labels refresh only
        ' when the movement itself raises Position.
        If e.PropertyName = "Position" Then
            ' Position is raised first, then the two properties derived from it, so bindings on
            ' the labels re-read the new spike.
            NotifyPropertyChanged("Position")
            NotifyPropertyChanged("DirectionLabel")
            NotifyPropertyChanged("DirectionColor")
        End If
    End Sub


#End Region

End Class
End Namespace
