Imports System.Xml
Imports System.Xml.Linq

Namespace Persistence.Common
''' <summary>
''' Maps a stagehand connection to the ipAddress and autoRepair elements, the same elements the
''' stagehand mappers write for their connections.
''' </summary>
Public Class ConnectionDataMapper
    Implements IConnectionDataMapper

    ''' <summary>
    ''' Writes child elements into the element the caller has open.
    ''' </summary>
    Public Sub Save(ByVal writer As XmlWriter, ByVal item As Object) Implements IDataMapper.Save
        Dim connection As IConnection = CType(item, IConnection)

        writer.WriteStartElement("ipAddress")
        writer.WriteValue(connection.Address)
        writer.WriteEndElement()

        writer.WriteStartElement("autoRepair")
        writer.WriteValue(connection.IsAutoReconnect)
        writer.WriteEndElement()

        connection.IsDirty = False
    End Sub

    ''' <summary>
    ''' Builds a new connection from the saved elements; a stagehand takes it over with CopyFrom.
    ''' </summary>
    Public Function Load(ByVal e As XElement) As IConnection Implements IConnectionDataMapper.Load
        Return CType(Create(e), IConnection)
    End Function

    Private Function Create(ByVal e As XElement, Optional ByVal owner As Object = Nothing) As Object Implements IDataMapper.Create
        Dim address As String = Nothing
        XMLHelper.ParseString(address, e.Elements("ipAddress").Value)
        ' Without a saved address the connection keeps its default one.
        Dim connection As Connection = If(String.IsNullOrEmpty(address), New Connection(), New Connection(address))

        Dim autoReconnect As Boolean = connection.IsAutoReconnect
        XMLHelper.ParseBoolean(autoReconnect, e.Elements("autoRepair").Value)
        connection.SetAutoReconnect(autoReconnect)

        connection.IsDirty = False
        Return connection
    End Function

End Class
End Namespace
