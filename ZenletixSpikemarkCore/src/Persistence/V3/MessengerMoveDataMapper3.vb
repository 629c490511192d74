' Writes a messenger movement to XML and rebuilds it, finding the messenger by its saved ID and
' attaching the result to the sequence step passed to Load. Save writes into an element the caller
' has opened. Load stores the step, then Create builds the movement and a new MessengerSpike from
' the saved message.
Imports System
Imports System.Linq
Imports System.Xml
Imports System.Xml.Linq
Imports Zenletix.SpikemarkCore.Movements
Imports Zenletix.SpikemarkCore.Spikes

Namespace Persistence.V3
    Public Class MessengerMoveDataMapper3
        Implements IMessengerMoveDataMapper

        Dim _sqStep As SequenceStep

        Private _Show As Show
        Public Property Show() As Show Implements IMessengerMoveDataMapper.Show
            Get
                Return _Show
            End Get
            Set(ByVal value As Show)
                _Show = value
            End Set
        End Property

        ''' <summary>
        ''' Position must be a MessengerSpike, because it is assigned to a variable of that type
        ''' before the spike element is written.
        ''' </summary>
        Sub Save(ByVal writer As System.Xml.XmlWriter, ByVal item As Object) Implements IMessengerMoveDataMapper.Save
            Dim movement As MessengerMovement = item

            writer.WriteStartElement("messengerName")
            writer.WriteValue(movement.Stagehand.Name)
            writer.WriteEndElement()

            writer.WriteStartElement("messengerID")
            writer.WriteValue(movement.Stagehand.ID.ToString)
            writer.WriteEndElement()

            writer.WriteStartElement("moveID")
            writer.WriteValue(movement.Guid.ToString)
            writer.WriteEndElement()

            Dim position As MessengerSpike = movement.Position
            writer.WriteStartElement("spike")

            writer.WriteStartElement("id")
            writer.WriteValue(position.ID.ToString)
            writer.WriteEndElement()

            writer.WriteStartElement("message")
            writer.WriteValue(position.Message)
            writer.WriteEndElement()

            writer.WriteEndElement()
        End Sub

        Function Load(Of T)(ByVal e As System.Xml.Linq.XElement, ByVal params As IStagehandMoveLoadParameters) As T Implements IMessengerMoveDataMapper.Load
            _sqStep = params.Owner
            Return Create(e)
        End Function

        ''' <summary>
        ''' Only messengerID and moveID are read from the header; messengerName is not used on load.
        ''' </summary>
        Function Create(ByVal e As System.Xml.Linq.XElement, Optional ByVal owner As Object = Nothing) As Object Implements IMessengerMoveDataMapper.Create
            Dim messengerID As System.Guid
            XMLHelper.ParseGUID(messengerID, e.Elements("messengerID").Value)
            Dim moveID As System.Guid
            XMLHelper.ParseGUID(moveID, e.Elements("moveID").Value)

            Dim stagehand As Stagehand = Show.Stagehands.GetById(messengerID)
            Dim movement As New MessengerMovement(stagehand, moveID)

            ' Only the message is read from the first spike element, and the saved spike id is not
            ' looked up, so the loaded position is always a new MessengerSpike. First throws if
            ' there is no spike element.
            Dim positionElement = e.Descendants("spike")

            Dim position As New MessengerSpike
            XMLHelper.ParseString(position.Message, positionElement.First.Elements("message").Value)
            movement.Position = position

            movement.Executor = _sqStep
            ' _sqStep is set only by Load, so Create must follow a Load call.
            _sqStep.Children.Add(movement)

            ' Both the new spike and the movement are marked clean, so the freshly loaded objects
            ' start out unchanged.
            position.IsDirty = False
            movement.IsDirty = False

            Return movement
        End Function
    End Class
End Namespace
