' Reads a cue from its XML element and writes it back. The id, description and colour become child
' elements, and each child movement is handed to the mapper for its type. Create pushes Show into
' every movement mapper, including the group mapper's own motor mapper, before building the cue,
' so Show and all mapper properties must be set beforehand. Save picks the mapper by testing each
' child's runtime type in turn and uses the same element names that Create searches for. Both end
' by clearing IsDirty, so a just-loaded or just-saved cue counts as unchanged.
Imports System.Xml
Imports System.Xml.Linq

Namespace Persistence.V2
    '	Maps data from a cue data to/from XML
    Public Class CueDataMapper
        Implements ICueDataMapper

        Public Property MotorMoveMapper As IMotorMoveDataMapper _
    Implements ICueDataMapper.MotorMoveMapper

        Public Property FxMoveMpaper As IFxMoveDataMapper _
    Implements ICueDataMapper.FxMoveMpaper

        Public Property MesgMoveMapper As IMessengerMoveDataMapper _
    Implements ICueDataMapper.MesgMoveMapper

        Public Property OSCMoveMapper As IOSCMovementDataMapper _
    Implements ICueDataMapper.OSCMoveMapper

        Public Property ModbusMoveMapper As IModbusMovementDataMapper _
    Implements ICueDataMapper.ModbusMoveMapper

        Public Property GroupMoveMapper As IGroupMoveDataMapper _
    Implements ICueDataMapper.GroupMoveMapper

        Public Property Show As Show _
    Implements ICueDataMapper.Show

        ''' <summary>
        ''' Creates a new Cue to map into based on the given XElement
        ''' </summary>
        ''' <param name="e">The XElement, read from a file, to create the Cue from</param>
        ''' <returns>A Cue</returns>
        Function Load(e As XElement) As Cue _
        Implements ICueDataMapper.Load
            ' Passes no owner and casts the result, which Create always builds as a Cue.
            Return DirectCast(Create(e, Nothing), Cue)
        End Function

        ''' <summary>
        ''' Creates a new Cue to map into based on the given XElement
        ''' </summary>
        ''' <param name="e">The XElement, read from a file, to create the Cue from</param>
        ''' <returns>A Cue</returns>
        Function Create(e As XElement, Optional owner As Object = Nothing) As Object _
        Implements IDataMapper.Create

            ' Propogate the show object to all the move mappers.
            MotorMoveMapper.Show = Show
            FxMoveMpaper.Show = Show
            MesgMoveMapper.Show = Show
            OSCMoveMapper.Show = Show
            ModbusMoveMapper.Show = Show
            GroupMoveMapper.Show = Show
            ' The group mapper carries its own motor mapper, which also needs Show.
            GroupMoveMapper.MotorMoveMapper.Show = Show

            ' cueId starts at 0, so if ParseDouble leaves it untouched the cue is created with ID
            ' 0.
            Dim cueId As Double = 0

            XMLHelper.ParseDouble(cueId, e.<id>.Value)

            ' The cue is constructed with the show's cue collection, so Show must not be Nothing
            ' here.
            Dim cue = New Cue(Show.Cues, cueId)

            With cue
                XMLHelper.ParseString(.Description, e.<description>.Value)
                XMLHelper.ParseString(.Color, e.<colour>.Value)
            End With

            ' Descendants matches these element names at any depth below e, not only direct
            ' children. Movements are loaded one element name at a time in this fixed order, so
            ' the mappers see all motor movements first and group movements last, however they are
            ' interleaved in the file.
            Dim moveElements = e.Descendants("motorMovement")

            For Each move In moveElements
                MotorMoveMapper.Load(move, cue, Nothing)
            Next

            moveElements = e.Descendants("fxMovement")

            For Each move In moveElements
                FxMoveMpaper.Load(move, cue)
            Next

            moveElements = e.Descendants("messengerMovement")

            For Each move In moveElements
                MesgMoveMapper.Load(move, cue)
            Next

            moveElements = e.Descendants("oscMessageMovement")

            For Each move In moveElements
                OSCMoveMapper.Load(move, cue)
            Next

            moveElements = e.Descendants("modbusWriteCoilMovement")

            For Each move In moveElements
                ModbusMoveMapper.Load(move, cue)
            Next

            moveElements = e.Descendants("groupMovement")

            For Each move In moveElements
                GroupMoveMapper.Load(move, cue)
            Next

            ' Cleared last, after all mappers have added movements, so the loaded cue starts out
            ' unmodified.
            cue.IsDirty = False
            Return cue
        End Function

        ''' <summary>
        ''' Save the Cue for use in the Show Recipe.
        ''' </summary>
        Sub Save(writer As XmlWriter, item As Object) _
        Implements IDataMapper.Save

            ' No enclosing element is written here, so the caller must open and close it around
            ' this call.
            Dim cue = DirectCast(item, Cue)

            With writer
                .WriteStartElement("id")
                .WriteValue(cue.ID)
                .WriteEndElement()

                .WriteStartElement("description")
                .WriteValue(cue.Description)
                .WriteEndElement()


                ' Written as colour, the same name Create reads back.
                .WriteStartElement("colour")
                .WriteValue(cue.Color)
                .WriteEndElement()

                ' ToList takes a snapshot of Children before iterating. Each child is tested
                ' against the types in this order and only the first match is written. A child of
                ' any other type produces no element.
                For Each child In cue.Children.ToList()

                    Dim motorMove = TryCast(child, MotorMovement)
                    If motorMove IsNot Nothing Then
                        .WriteStartElement("motorMovement")
                        MotorMoveMapper.Save(writer, child)
                        .WriteEndElement()
                        Continue For
                    End If

                    Dim fxMove = TryCast(child, FxMovement)
                    If fxMove IsNot Nothing Then
                        .WriteStartElement("fxMovement")
                        FxMoveMpaper.Save(writer, child)
                        .WriteEndElement()
                        Continue For
                    End If

                    Dim messengerMove = TryCast(child, MessengerMovement)
                    If messengerMove IsNot Nothing Then
                        .WriteStartElement("messengerMovement")
                        MesgMoveMapper.Save(writer, child)
                        .WriteEndElement()
                        Continue For
                    End If

                    Dim oscMessengerMovement = TryCast(child, OSCMessageMovement)
                    If oscMessengerMovement IsNot Nothing Then
                        .WriteStartElement("oscMessageMovement")
                        OSCMoveMapper.Save(writer, child)
                        .WriteEndElement()
                        Continue For
                    End If

                    Dim modbusCoilMove = TryCast(child, ModbusWriteCoilMovement)
                    If modbusCoilMove IsNot Nothing Then
                        .WriteStartElement("modbusWriteCoilMovement")
                        ModbusMoveMapper.Save(writer, child)
                        .WriteEndElement()
                        Continue For
                    End If

                    Dim groupMove = TryCast(child, GroupMovement)
                    If groupMove IsNot Nothing Then
                        .WriteStartElement("groupMovement")
                        GroupMoveMapper.Save(writer, child)
                        .WriteEndElement()
                        Continue For
                    End If

                Next

            End With

            ' Cleared only after all children are written, so if a mapper throws, the cue stays
            ' dirty.
            cue.IsDirty = False

        End Sub

    End Class
End Namespace
