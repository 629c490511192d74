' Writes an OSCStagehand's name, ID and connection settings to XML and builds a new OSCStagehand
' from them. Both methods cast the connection to OSCStagehandConnection to reach its port. Both
' leave the stagehand and its connection marked not dirty.
Imports System.Text.Json
Imports System.Xml.Serialization
Imports Zenletix.SpikemarkCore.Stagehands

Namespace Persistence.Common
    Public Class OSCStagehandDataMapper
        Implements IOSCStagehandDataMapper

#Region "Fields"

        Private _ConnectionMapper As IConnectionDataMapper

#End Region

#Region "Properties"


        Public Property ConnectionMapper As IConnectionDataMapper Implements IOSCStagehandDataMapper.ConnectionMapper
            Get
                Return _ConnectionMapper
            End Get
            Set(value As IConnectionDataMapper)
                _ConnectionMapper = value
            End Set
        End Property


#End Region

#Region "Methods"

        ''' <summary>
        ''' Create reads back name, id, ipAddress, autoRepair and port; a missing autoRepair
        ''' leaves the constructor's reconnect setting.
        ''' </summary>
        Public Sub Save(ByVal writer As System.Xml.XmlWriter, ByVal item As Object) Implements IDataMapper.Save
            ' CType throws InvalidCastException if item is not an OSCStagehand.
            Dim stagehand = CType(item, OSCStagehand)

            ' Write the name
            writer.WriteStartElement("name")
            writer.WriteValue(stagehand.Name)
            writer.WriteEndElement()

            'Write the ID
            writer.WriteStartElement("id")
            writer.WriteValue(stagehand.ID.ToString())
            writer.WriteEndElement()

            'Write out the connection information first

            'Write the IP address
            writer.WriteStartElement("ipAddress")
            writer.WriteValue(stagehand.Connection.Address)
            writer.WriteEndElement()

            'Write the auto connect or not
            writer.WriteStartElement("autoRepair")
            writer.WriteValue(stagehand.Connection.IsAutoReconnect)
            writer.WriteEndElement()


            writer.WriteStartElement("port")
            ' Port exists only on OSCStagehandConnection, so the connection is cast here, and any
            ' other connection type throws.
            writer.WriteValue(CType(stagehand.Connection, OSCStagehandConnection).Port)
            writer.WriteEndElement()

            stagehand.IsDirty = False
            stagehand.Connection.IsDirty = False

        End Sub

        Function Load(ByVal e As System.Xml.Linq.XElement) As OSCStagehand Implements IOSCStagehandDataMapper.Load
            Return CType(Create(e), OSCStagehand)
        End Function

        Private Function Create(ByVal e As System.Xml.Linq.XElement, Optional owner As Object = Nothing) As Object Implements IDataMapper.Create


            Dim idTemp As Guid = Nothing
            XMLHelper.ParseGUID(idTemp, e.Elements("id").Value)

            ' The ID is parsed first because the OSCStagehand constructor takes it. The connection
            ' is taken from the new stagehand rather than created here.
            Dim stagehand As OSCStagehand = New OSCStagehand(idTemp)
            Dim connection As OSCStagehandConnection = CType(stagehand.Connection, OSCStagehandConnection)

            XMLHelper.ParseString(stagehand.Name, e.Elements("name").Value)

            XMLHelper.ParseString(connection.Address, e.Elements("ipAddress").Value)

            Dim autoRepair As Boolean
            If Boolean.TryParse(e.Elements("autoRepair").Value, autoRepair) Then
                connection.IsAutoReconnect = autoRepair
            End If

            ' The port starts from the connection's current value and is assigned back once after
            ' parsing.
            Dim port = connection.Port
            XMLHelper.ParseInteger(port, e.Elements("port").Value)
            connection.Port = port


            ' Cleared last, so the new stagehand and its connection start out not dirty after the
            ' assignments above.
            stagehand.IsDirty = False
            connection.IsDirty = False

            Return stagehand
        End Function
#End Region

    End Class
End Namespace
