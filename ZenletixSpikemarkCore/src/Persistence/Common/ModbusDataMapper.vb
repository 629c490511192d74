Namespace Persistence.Common
    ''' <summary>
    ''' Maps ModbusEffect model objects to and from XML representation for persistence.
    ''' </summary>
    Public Class ModbusDataMapper
        Implements IModbusDataMapper

        Public Property ConnectionMapper As IConnectionDataMapper Implements IModbusDataMapper.ConnectionMapper

        ''' <summary>
        ''' Writes the XML representation of the specified entity to the specified
        ''' writer.
        ''' </summary>
        ''' <param name="writer">The writer to be written to.</param>
        ''' <param name="item">The entity to be persisted.</param>
        Public Sub Save(ByVal writer As System.Xml.XmlWriter, ByVal item As Object) Implements IDataMapper.Save
            ' The caller must already have opened the enclosing element, because only child
            ' elements are written. Their names must match those Create reads.
            Dim modbus As ModbusEffect = CType(item, ModbusEffect)

            writer.WriteStartElement("name")
            writer.WriteValue(modbus.Name)
            writer.WriteEndElement()

            writer.WriteStartElement("id")
            writer.WriteValue(modbus.ID.ToString())
            writer.WriteEndElement()

            writer.WriteStartElement("ipAddress")
            writer.WriteValue(modbus.Connection.Address)
            writer.WriteEndElement()

            writer.WriteStartElement("autoRepair")
            writer.WriteValue(modbus.Connection.IsAutoReconnect)
            writer.WriteEndElement()

            ' Port and timeout live on the ConnectionModbus, while unitId lives on the effect
            ' itself. A connection of any other type throws InvalidCastException after name, id,
            ' ipAddress and autoRepair are already written.
            Dim polledConn As ConnectionModbus = CType(modbus.Connection, ConnectionModbus)
            writer.WriteStartElement("port")
            writer.WriteValue(polledConn.Port)
            writer.WriteEndElement()

            writer.WriteStartElement("unitId")
            writer.WriteValue(modbus.UnitId)
            writer.WriteEndElement()

            writer.WriteStartElement("timeout")
            writer.WriteValue(polledConn.TimeoutMS)
            writer.WriteEndElement()

            ' These are cleared only after every element is written, so a writer exception leaves
            ' both objects marked as changed.
            modbus.IsDirty = False
            modbus.Connection.IsDirty = False
        End Sub

        ''' <summary>
        ''' Loads the specified entity from the XML representation.
        ''' </summary>
        ''' <param name="e">The xml data to be loaded from.</param>
        Public Function Load(ByVal e As System.Xml.Linq.XElement) As ModbusEffect Implements IModbusDataMapper.Load
            Return CType(Create(e), ModbusEffect)
        End Function

        ''' <summary>
        ''' Creates a new entity using the specified XElement.
        ''' </summary>
        ''' <param name="e">The XElement containing the necessary data.</param>
        ''' <param name="owner">An optional parameter; it is not used.</param>
        Private Function Create(ByVal e As System.Xml.Linq.XElement, Optional ByVal owner As Object = Nothing) As Object Implements IDataMapper.Create

            Dim id As Guid = Nothing
            ' The ID must be parsed before construction because ModbusEffect takes it in its
            ' constructor.
            XMLHelper.ParseGUID(id, e.Elements("id").Value)
            Dim modbus As New ModbusEffect(id)

            ' The cast runs before any field is set, so a connection that is not ConnectionModbus
            ' fails before partial assignment.
            Dim polledConn As ConnectionModbus = CType(modbus.Connection, ConnectionModbus)

            XMLHelper.ParseString(modbus.Name, e.Elements("name").Value)
            XMLHelper.ParseString(polledConn.Address, e.Elements("ipAddress").Value)
            ' Each element is looked up by name, so reading order need not match the order Save
            ' writes in. A missing element yields Nothing for Value.
            XMLHelper.ParseInteger(modbus.UnitId, e.Elements("unitId").Value)
            XMLHelper.ParseInteger(polledConn.TimeoutMS, e.Elements("timeout").Value)
            XMLHelper.ParseInteger(polledConn.Port, e.Elements("port").Value)
            XMLHelper.ParseBoolean(polledConn.IsAutoReconnect, e.Elements("autoRepair").Value)

            ' Both flags are cleared after all assignments so the loaded effect and its connection
            ' start as unchanged.
            modbus.IsDirty = False
            modbus.Connection.IsDirty = False
            Return modbus
        End Function


    End Class

End Namespace
