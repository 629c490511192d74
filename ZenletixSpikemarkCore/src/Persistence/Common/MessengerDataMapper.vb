Namespace Persistence.Common
    ''' <summary>
    ''' Maps Messenger model objects to and from XML representation for persistence.
    ''' </summary>
    Public Class MessengerDataMapper
        Implements IMessengerDataMapper

        Public Property ConnectionMapper As IConnectionDataMapper Implements IMessengerDataMapper.ConnectionMapper

        ''' <summary>
        ''' Writes the XML representation of the specified entity to the specified
        ''' writer.
        ''' </summary>
        ''' <param name="writer">The writer to be written to.</param>
        ''' <param name="item">The entity to be persisted.</param>
        Public Sub Save(ByVal writer As System.Xml.XmlWriter, ByVal item As Object) Implements IDataMapper.Save
            ' Only child elements are written, so the caller must already have opened the
            ' enclosing element. The names must match those Create reads.
            Dim msg As Messenger = CType(item, Messenger)

            writer.WriteStartElement("name")
            writer.WriteValue(msg.Name)
            writer.WriteEndElement()

            writer.WriteStartElement("id")
            writer.WriteValue(msg.ID.ToString())
            writer.WriteEndElement()

            writer.WriteStartElement("ipAddress")
            writer.WriteValue(msg.Connection.Address)
            writer.WriteEndElement()

            writer.WriteStartElement("autoRepair")
            writer.WriteValue(msg.Connection.IsAutoReconnect)
            writer.WriteEndElement()

            ' The connection must be a ConnectionUDP. Any other type throws InvalidCastException
            ' here, after name, id, ipAddress and autoRepair have already been written.
            Dim udp As ConnectionUDP = CType(msg.Connection, ConnectionUDP)

            writer.WriteStartElement("port")
            writer.WriteValue(udp.Port)
            writer.WriteEndElement()

            ' These are cleared only after the last element is written, so a failed write leaves
            ' both objects marked as changed.
            msg.IsDirty = False
            msg.Connection.IsDirty = False
        End Sub

        ''' <summary>
        ''' Loads the specified entity from the XML representation.
        ''' </summary>
        ''' <param name="e">The xml data to be loaded from.</param>
        Public Function Load(ByVal e As System.Xml.Linq.XElement) As Messenger Implements IMessengerDataMapper.Load
            Return CType(Create(e), Messenger)
        End Function

        ''' <summary>
        ''' Creates a new entity using the specified XElement.
        ''' </summary>
        ''' <param name="e">The XElement containing the necessary data.</param>
        ''' <param name="owner">An optional parameter; it is not used.</param>
        Private Function Create(ByVal e As System.Xml.Linq.XElement, Optional ByVal owner As Object = Nothing) As Object Implements IDataMapper.Create
            Dim udp As ConnectionUDP
            Dim m As Messenger
            Dim id As Guid = Nothing

            ' The ID is parsed first because the Messenger constructor takes it. A missing element
            ' yields Nothing for Value.
            XMLHelper.ParseGUID(id, e.Elements("id").Value)
            m = New Messenger(id)
            ' The cast happens before any field is set. A connection that is not ConnectionUDP
            ' throws InvalidCastException here.
            udp = CType(m.Connection, ConnectionUDP)
            XMLHelper.ParseString(m.Name, e.Elements("name").Value)
            XMLHelper.ParseString(udp.Address, e.Elements("ipAddress").Value)
            Dim autoRepair As Boolean
            If Boolean.TryParse(e.Elements("autoRepair").Value, autoRepair) Then udp.IsAutoReconnect = autoRepair
            XMLHelper.ParseInteger(udp.Port, e.Elements("port").Value)

            ' Both flags are cleared after every assignment so the loaded messenger and its
            ' connection start as unchanged.
            m.IsDirty = False
            udp.IsDirty = False
            Return m
        End Function
    End Class

End Namespace
