' Wraps a PresetSequence built from a given cue with a name, a description and an Id, and renders
' the sequence as readable step-by-step text through MotorParagraph. The constructor subscribes to
' four sources: the base cue's child collection, its child-move event, the sequence's child
' stagehand event and the sequence's PropertyChanged. Each handler re-raises MotorParagraph so
' bound views rebuild the text, and collection changes also re-raise PresetSequence. Name and
' Description mark the preset dirty when they change.
Imports System.Text
Imports Zenletix.SpikemarkCore.Persistence.Models
Namespace Persistence.V2.Models
Public Class OldPreset
    Inherits PersistableComponent

    Private _presetSequence As PresetSequence
    Private _name As String
    Private _description As String
    ''' <summary>
    ''' Assigned once in the constructor and exposed read-only, so each instance keeps one identity
    ''' for its lifetime.
    ''' </summary>
    Private _Id As Guid

    Public Sub New(oldCue As OldCue)
        _presetSequence = New PresetSequence(oldCue)
        _Id = Guid.NewGuid()
        AddHandler _presetSequence.BaseOldCue.Children.CollectionChanged, AddressOf HandleCueChildCollectionChange
        AddHandler _presetSequence.BaseOldCue.ChildMoveChanged, AddressOf HandleChildMoveChanged
        AddHandler _presetSequence.ChildStagehandPropertyChanged, AddressOf HandleChildStagehandPropertyChanged
        AddHandler _presetSequence.PropertyChanged, AddressOf HandleSequencePropertyChagned
        ' A single space differs from the initial Nothing under VB string comparison, which treats
        ' Nothing as empty, so a new preset starts dirty and has already raised its change
        ' notifications.
        Name = " "
        Description = " "
    End Sub

    Public ReadOnly Property Id As Guid
        Get
            Return _Id
        End Get

    End Property
    Public Property Name As String
        Get
            Return _name
        End Get
        Set(value As String)
            ' VB <> treats Nothing and "" as equal, so assigning "" to an unset name counts as no
            ' change. A real change marks the preset dirty and also raises MotorParagraph.
            If value <> _name Then
                _name = value
                IsDirty = True
                NotifyPropertyChanged("Name")
                NotifyPropertyChanged("MotorParagraph")
            End If
        End Set
    End Property

    Public Property Description As String
        Get
            Return _description
        End Get
        Set(value As String)
            If value <> _description Then
                _description = value
                IsDirty = True
                NotifyPropertyChanged("Description")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Rebuilt on every read by walking each cue of PresetSequence in order. Each cue becomes "Step
    ''' n:" followed by one block per recognised child and then a blank line. For one cue with a
    ''' single motor move the text is "Step 1:", then "Lift1: ", then a tab and "Move to Top (12.5 "
    ''' plus the PosUnits name and ")". Numbers are formatted by StringBuilder.Append using the
    ''' current culture.
    ''' </summary>
    Public ReadOnly Property MotorParagraph As String
        Get
            Dim cueCount As Integer = PresetSequence.Cues.Count
            Dim pres As New StringBuilder
            For x As Integer = 0 To cueCount - 1
                pres.Append("Step ")
                pres.Append(x + 1)
                pres.Append(":")
                pres.Append(ControlChars.CrLf)
                Dim cue As OldCue = PresetSequence.Cues(x)
                ' Each child is tested against all five movement types independently, and a child
                ' of none of them adds no text.
                For Each child As OldMovement In cue.Children
                    Dim motorMove = TryCast(child, OldMotorMovement)
                    Dim groupMove = TryCast(child, OldGroupMovement)
                    Dim fxMove = TryCast(child, OldFxMovement)
                    Dim messengerMove = TryCast(child, OldMessengerMovement)
                    Dim modbusWriteCoilMove = TryCast(child, OldModbusWriteCoilMovement)
                    If motorMove IsNot Nothing Then
                        Dim sb0 As New StringBuilder
                        sb0.Append(motorMove.Motor.Name)
                        sb0.Append(": ")
                        sb0.Append(ControlChars.CrLf)
                        sb0.Append(ControlChars.Tab)
                        sb0.Append("Move to ")
                        sb0.Append(motorMove.Position.Name)
                        sb0.Append(" (")
                        sb0.Append(motorMove.Position.Value)
                        sb0.Append(" ")
                        sb0.Append(motorMove.PosUnits.ToString)
                        sb0.Append(")")
                        sb0.Append(ControlChars.CrLf)
                        pres.Append(sb0)
                    End If
                    ' A group block puts the group name on its own line without a colon, then
                    ' indents each member motor one tab and its move two tabs.
                    If groupMove IsNot Nothing Then
                        Dim header As New StringBuilder
                        header.Append(groupMove.Stagehand.Name)
                        header.Append(ControlChars.CrLf)
                        For Each motorMove_ As OldMotorMovement In groupMove.Children
                            Dim sb0 As New StringBuilder
                            sb0.Append(ControlChars.Tab)
                            sb0.Append(motorMove_.Motor.Name)
                            sb0.Append(": ")
                            sb0.Append(ControlChars.CrLf)
                            sb0.Append(ControlChars.Tab)
                            sb0.Append(ControlChars.Tab)
                            sb0.Append("Move to ")
                            sb0.Append(motorMove_.Position.Name)
                            sb0.Append(" (")
                            sb0.Append(motorMove_.Position.Value)
                            sb0.Append(" ")
                            sb0.Append(motorMove_.PosUnits.ToString)
                            sb0.Append(")")
                            sb0.Append(ControlChars.CrLf)
                            header.Append(sb0)

                        Next
                        pres.Append(header)
                    End If
                    ' Only outputs whose state is not Unknown are listed, so an Fx move that sets
                    ' just output 2 yields the name line and a single "Output 2" line.
                    If fxMove IsNot Nothing Then
                        Dim spike = TryCast(fxMove.Position, Global.Zenletix.SpikemarkCore.Spikes.FxSpike)
                        Dim sb0 As New StringBuilder
                        sb0.Append(fxMove.Stagehand.Name)
                        sb0.Append(": ")
                        sb0.Append(ControlChars.CrLf)
                        If spike.Output1 <> Stagehand.SwitchState.Unknown Then
                            sb0.Append(ControlChars.Tab)
                            sb0.Append("Output 1 ")
                            sb0.Append(spike.Output1.ToString)
                            sb0.Append(ControlChars.CrLf)
                        End If
                        If spike.Output2 <> Stagehand.SwitchState.Unknown Then
                            sb0.Append(ControlChars.Tab)
                            sb0.Append("Output 2 ")
                            sb0.Append(spike.Output2.ToString)
                            sb0.Append(ControlChars.CrLf)
                        End If

                        If spike.Output3 <> Stagehand.SwitchState.Unknown Then
                            sb0.Append(ControlChars.Tab)
                            sb0.Append("Output 3 ")
                            sb0.Append(spike.Output3.ToString)
                            sb0.Append(ControlChars.CrLf)
                        End If
                        If spike.Output4 <> Stagehand.SwitchState.Unknown Then
                            sb0.Append(ControlChars.Tab)
                            sb0.Append("Output 4 ")
                            sb0.Append(spike.Output4.ToString)
                            sb0.Append(ControlChars.CrLf)
                        End If
                        pres.Append(sb0)
                    End If
                    ' Messenger and Modbus coil blocks read their detail by casting the movement's
                    ' Position to the matching spike type.
                    If messengerMove IsNot Nothing Then
                        Dim sb0 As New StringBuilder
                        sb0.Append(messengerMove.Stagehand.Name)
                        sb0.Append(": ")
                        sb0.Append(ControlChars.CrLf)
                        sb0.Append(ControlChars.Tab)
                        sb0.Append("Send ")
                        sb0.Append(DirectCast(messengerMove.Position, MessengerSpike).Message)
                        sb0.Append(ControlChars.CrLf)
                        pres.Append(sb0)
                    End If
                    If modbusWriteCoilMove IsNot Nothing Then
                        Dim sb0 As New StringBuilder
                        sb0.Append(modbusWriteCoilMove.Stagehand.Name)
                        sb0.Append(": ")
                        sb0.Append(ControlChars.CrLf)
                        sb0.Append(ControlChars.Tab)
                        sb0.Append("Coil ")
                        sb0.Append(DirectCast(modbusWriteCoilMove.Position, ModbusWriteCoilSpike).Coil)
                        sb0.Append(" ")
                        sb0.Append(DirectCast(modbusWriteCoilMove.Position, ModbusWriteCoilSpike).Output.ToString)
                        sb0.Append(ControlChars.CrLf)
                        pres.Append(sb0)
                    End If
                Next
                pres.Append(ControlChars.CrLf)
            Next
            ' A circular sequence gets a closing repeat step numbered one past the last cue, so
            ' three cues end with "Step 4: Repeat". With no cues the text is empty, or only "Step
            ' 1: Repeat" when circular.
            If PresetSequence.CircularSequence Then
                pres.Append("Step ")
                pres.Append(cueCount + 1)
                pres.Append(": Repeat")
                pres.Append(ControlChars.CrLf)
                pres.Append(ControlChars.CrLf)
            End If
            Return pres.ToString()
        End Get
    End Property

    Public ReadOnly Property PresetSequence As PresetSequence
        Get
            Return _presetSequence
        End Get
    End Property

    ''' <summary>
    ''' Returns Name so that list displays show the preset's name.
    ''' </summary>
    Public Overrides Function ToString() As String
        Return Name
    End Function

    ''' <summary>
    ''' Changes to the base cue's children re-announce both the rendered text and the PresetSequence
    ''' property.
    ''' </summary>
    Private Sub HandleCueChildCollectionChange(sender As Object, e As Specialized.NotifyCollectionChangedEventArgs)
        NotifyPropertyChanged("MotorParagraph")
        NotifyPropertyChanged("PresetSequence")
    End Sub

    ''' <summary>
    ''' Move, stagehand and sequence changes can alter the rendered text, so each of these three
    ''' handlers re-announces only MotorParagraph.
    ''' </summary>
    Private Sub HandleChildMoveChanged(move As OldMovement)
        NotifyPropertyChanged("MotorParagraph")
    End Sub


    Private Sub HandleChildStagehandPropertyChanged()
        NotifyPropertyChanged("MotorParagraph")
    End Sub

    Private Sub HandleSequencePropertyChagned(sender As Object, e As ComponentModel.PropertyChangedEventArgs)
        NotifyPropertyChanged("MotorParagraph")
    End Sub
End Class
End Namespace
