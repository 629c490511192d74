' Reads and writes cues and two kinds of FX action as XML. The cue mapper writes id, description
' and colour elements, then wraps each child movement in an element chosen by its runtime type and
' passes the body to the matching per-kind mapper. Loading pushes the shared Show into every
' sub-mapper, creates the cue, and then loads each kind of wrapper in a fixed order. The two
' action mappers write a type tag, the stagehand's GUID and debounce seconds, plus an output
' number for output disabling, and rebuild the action by looking the stagehand up in Show. Every
' save and load here clears the item's dirty flag.
Imports System.Xml
Imports System.Xml.Linq

Imports Zenletix.SpikemarkCore.Persistence.V2.Models
Imports Zenletix.SpikemarkCore.FxActions
Imports Zenletix.SpikemarkCore.Spikes

Namespace Persistence.V2

    ''' <summary>
    ''' Load uses all six movement mappers, the group mapper's own motor mapper and Show without
    ''' null checks; Save uses only the mappers for movement kinds the cue actually contains.
    ''' </summary>
    Public Class OldCueDataMapper : Implements IOldCueDataMapper

        Public Property MotorMoveMapper As IMotorMoveDataMapper Implements IOldCueDataMapper.MotorMoveMapper
        Public Property FxMoveMpaper As IFxMoveDataMapper Implements IOldCueDataMapper.FxMoveMpaper
        Public Property MesgMoveMapper As IMessengerMoveDataMapper Implements IOldCueDataMapper.MesgMoveMapper
        Public Property OSCMoveMapper As IOSCMovementDataMapper Implements IOldCueDataMapper.OSCMoveMapper
        Public Property ModbusMoveMapper As IModbusMovementDataMapper Implements IOldCueDataMapper.ModbusMoveMapper
        Public Property GroupMoveMapper As IGroupMoveDataMapper Implements IOldCueDataMapper.GroupMoveMapper

        Public Property Show() As Show Implements IOldCueDataMapper.Show

        Public Sub Save(writer As System.Xml.XmlWriter, item As Object) Implements IDataMapper.Save
            Dim ocue As OldCue = DirectCast(item, OldCue)
            writer.WriteStartElement("id")
            writer.WriteValue(ocue.ID)
            writer.WriteEndElement()

            writer.WriteStartElement("description")
            writer.WriteValue(ocue.Description)
            writer.WriteEndElement()

            writer.WriteStartElement("colour")
            writer.WriteValue(ocue.Color)
            writer.WriteEndElement()

            ' Loops over a ToList copy, so the live children collection is not enumerated while
            ' the mappers run; a movement of any kind not listed below is skipped and not written.
            For Each oldMove In ocue.Children.ToList

                ' The first matching TypeOf test wins, so a subclass tested after its base type
                ' would be written under the base type's element.
                If TypeOf oldMove Is OldMotorMovement Then
                    writer.WriteStartElement("motorMovement")
                    MotorMoveMapper.Save(writer, oldMove)
                    writer.WriteEndElement()
                ElseIf TypeOf oldMove Is OldFxMovement Then
                    writer.WriteStartElement("fxMovement")
                    FxMoveMpaper.Save(writer, oldMove)
                    writer.WriteEndElement()
                ElseIf TypeOf oldMove Is OldMessengerMovement Then
                    writer.WriteStartElement("messengerMovement")
                    MesgMoveMapper.Save(writer, oldMove)
                    writer.WriteEndElement()
                ElseIf TypeOf oldMove Is OldOSCMessageMovement Then
                    writer.WriteStartElement("oscMessageMovement")
                    OSCMoveMapper.Save(writer, oldMove)
                    writer.WriteEndElement()
                ElseIf TypeOf oldMove Is OldModbusWriteCoilMovement Then
                    writer.WriteStartElement("modbusWriteCoilMovement")
                    ModbusMoveMapper.Save(writer, oldMove)
                    writer.WriteEndElement()
                ElseIf TypeOf oldMove Is OldGroupMovement Then
                    writer.WriteStartElement("groupMovement")
                    GroupMoveMapper.Save(writer, oldMove)
                    writer.WriteEndElement()
                End If
            Next

            ' Cleared only after every child has been written, so an exception partway through
            ' leaves the cue dirty.
            ocue.IsDirty = False

        End Sub

        Public Function Load(e As XElement) As OldCue Implements IOldCueDataMapper.Load
            Return DirectCast(Create(e), OldCue)

        End Function

        ''' <summary>
        ''' Though Private, it implements IDataMapper.Create, so it is also reachable through that
        ''' interface; the owner argument is ignored.
        ''' </summary>
        Private Function Create(e As XElement, Optional owner As Object = Nothing) As Object Implements IDataMapper.Create

            ' Show must reach each sub-mapper, including the group mapper's nested motor mapper,
            ' before any movement is loaded.
            MotorMoveMapper.Show = Show
            FxMoveMpaper.Show = Show
            MesgMoveMapper.Show = Show
            OSCMoveMapper.Show = Show
            ModbusMoveMapper.Show = Show
            GroupMoveMapper.Show = Show
            GroupMoveMapper.MotorMoveMapper.Show = Show

            Dim cueID As Double = 0
            ' Elements(...).Value is the Visual Basic XML extension, which gives the first
            ' matching child's text or Nothing when there is none.
            XMLHelper.ParseDouble(cueID, e.Elements("id").Value)

            ' The cue exists before any movement is loaded, so each movement mapper receives it
            ' through its load parameters.
            Dim oCue As New OldCue(Show.OldCues, cueID)

            XMLHelper.ParseString(oCue.Description, e.Elements("description").Value)
            XMLHelper.ParseString(oCue.Color, e.Elements("colour").Value)

            Dim movelements As IEnumerable(Of XElement)
            ' Descendants matches at any depth below the cue element, not only direct children;
            ' wrappers are processed grouped by kind in this fixed order, not in document order.
            movelements = e.Descendants("motorMovement")
            For Each el In movelements
                MotorMoveMapper.Load(Of OldMotorMovement)(el, New StagehandMoveLoadParameters(oCue, Nothing))
            Next


            movelements = e.Descendants("fxMovement")
            For Each el In movelements
                FxMoveMpaper.Load(Of OldFxMovement)(el, New StagehandMoveLoadParameters(oCue, Nothing))
            Next

            movelements = e.Descendants("messengerMovement")
            For Each el In movelements
                MesgMoveMapper.Load(Of OldMessengerMovement)(el, New StagehandMoveLoadParameters(oCue, Nothing))
            Next

            movelements = e.Descendants("oscMessageMovement")
            For Each el In movelements
                OSCMoveMapper.Load(Of OldOSCMessageMovement)(el, New StagehandMoveLoadParameters(oCue, Nothing))
            Next

            movelements = e.Descendants("modbusWriteCoilMovement")
            For Each el In movelements
                ModbusMoveMapper.Load(Of OldModbusWriteCoilMovement)(el, New StagehandMoveLoadParameters(oCue, Nothing))
            Next

            movelements = e.Descendants("groupMovement")
            For Each el In movelements
                GroupMoveMapper.Load(Of OldGroupMovement)(el, New StagehandMoveLoadParameters(oCue, Nothing))
            Next

            ' Set only after every child has been loaded, so the returned cue starts out clean.
            oCue.IsDirty = False
            Return oCue

        End Function

    End Class

    ''' <summary>
    ''' Create never reads the type element back.
    ''' </summary>
    Public Class DisableStagehandDataMapper : Implements IFxActionDataMapper

        Public Property Show() As Show Implements IFxActionDataMapper.Show

        Public Sub Save(writer As XmlWriter, item As Object) Implements IDataMapper.Save

            Dim daction As DeactivateStagehandFxAction = DirectCast(item, DeactivateStagehandFxAction)
            writer.WriteStartElement("type")
            writer.WriteValue("deactivateStagehandAction")
            writer.WriteEndElement()
            writer.WriteStartElement("stagehand")
            ' Stored as the GUID string so Create can find the stagehand again by ID; Save needs a
            ' non-Nothing Stagehand.
            writer.WriteValue(daction.Stagehand.ID.ToString)
            writer.WriteEndElement()
            writer.WriteStartElement("debounce")
            writer.WriteValue(daction.DebounceSeconds)
            writer.WriteEndElement()

            daction.IsDirty = False

        End Sub

        Public Function Load(e As XElement) As IFXAction Implements IFxActionDataMapper.Load

            Return DirectCast(Create(e), IFXAction)

        End Function

        Private Function Create(e As XElement, Optional owner As Object = Nothing) As Object Implements IDataMapper.Create

            Dim debounce As Double
            Dim hand As Guid

            ' Reads the first matching element at any depth, or Nothing if there is none.
            XMLHelper.ParseDouble(debounce, e.Descendants("debounce").Value)
            XMLHelper.ParseGUID(hand, e.Descendants("stagehand").Value)

            Dim action = New DeactivateStagehandFxAction(Show.Stagehands.GetById(hand))

            action.IsDirty = False

            If Not action Is Nothing Then
                action.DebounceSeconds = debounce
            End If


            Return action

        End Function

    End Class

    Public Class DisableFxOutputDataMapper : Implements IFxActionDataMapper

        Public Property Show() As Show Implements IFxActionDataMapper.Show

        Public Sub Save(writer As XmlWriter, item As Object) Implements IDataMapper.Save

            Dim daction As DisableFXOutputAction = DirectCast(item, DisableFXOutputAction)
            writer.WriteStartElement("type")
            writer.WriteValue("disableFXOutputAction")
            writer.WriteEndElement()
            writer.WriteStartElement("stagehand")
            writer.WriteValue(daction.Stagehand.ID.ToString)
            writer.WriteEndElement()
            writer.WriteStartElement("output")
            writer.WriteValue(daction.Output)
            writer.WriteEndElement()
            writer.WriteStartElement("debounce")
            writer.WriteValue(daction.DebounceSeconds)
            writer.WriteEndElement()

            daction.IsDirty = False

        End Sub

        Public Function Load(e As XElement) As IFXAction Implements IFxActionDataMapper.Load
            Return DirectCast(Create(e), IFXAction)
        End Function

        Private Function Create(e As XElement, Optional owner As Object = Nothing) As Object Implements IDataMapper.Create

            Dim debounce As Double
            Dim hand As Guid
            ' Starts at 0, the default for an Integer.
            Dim outputnumber As Integer

            XMLHelper.ParseDouble(debounce, e.Descendants("debounce").Value)
            XMLHelper.ParseGUID(hand, e.Descendants("stagehand").Value)
            XMLHelper.ParseInteger(outputnumber, e.Descendants("output").Value)

            ' DirectCast throws InvalidCastException if the GUID resolves to a stagehand that is
            ' not an Fx, while a Nothing lookup result passes through the cast unchanged.
            Dim action = New DisableFXOutputAction(DirectCast(Me.Show.Stagehands.GetById(hand), Fx),
                    outputnumber)

            action.IsDirty = False

            If Not action Is Nothing Then
                action.DebounceSeconds = debounce
            End If


            Return action

        End Function

    End Class
End Namespace
