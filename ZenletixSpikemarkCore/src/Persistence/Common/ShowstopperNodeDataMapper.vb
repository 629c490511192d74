' Writes a showstopper node's id, name and active flag as child elements and reads them back into
' a new node, leaving the node marked clean after either direction.
Imports System.Xml
Imports System.Xml.Linq

Namespace Persistence.Common
Public Class ShowstopperNodeDataMapper
    Implements IShowstopperNodeDataMapper

    Public Sub Save(writer As XmlWriter, item As Object) Implements IDataMapper.Save
        Dim node As ShowstopperNode = DirectCast(item, ShowstopperNode)
        writer.WriteStartElement("id")
        writer.WriteValue(node.Id)
        writer.WriteEndElement()
        writer.WriteStartElement("name")
        writer.WriteValue(node.Name)
        writer.WriteEndElement()
        writer.WriteStartElement("active")
        writer.WriteValue(node.Active)
        writer.WriteEndElement()

        ' Saving marks the node clean, so its values count as persisted once they are written.
        node.IsDirty = False
    End Sub

    Public Function Load(e As XElement) As ShowstopperNode Implements IShowstopperNodeDataMapper.Load
        Return DirectCast(Create(e), ShowstopperNode)
    End Function

    Private Function Create(e As XElement, Optional owner As Object = Nothing) As Object Implements IDataMapper.Create
        Dim id As Integer
        ParseInteger(id, e.Elements(XName.Get("id", "")).Value)
        ' The node is built with the parsed id, and its name and active flag are then overwritten
        ' from the file.
        Dim node As New ShowstopperNode(id, Nothing, True)

        ParseString(node.Name, e.Elements(XName.Get("name", "")).Value)
        ParseBoolean(node.Active, e.Elements(XName.Get("active", "")).Value)

        ' Reset after the property assignments so the values just read do not count as unsaved
        ' changes.
        node.IsDirty = False

        Return node
    End Function

End Class
End Namespace
