Imports System.Xml
Imports System.Xml.Linq

Namespace Persistence.Common
''' <summary>
''' Writes only the id, name and active children; the enclosing showstopperNode element is written
''' by ShowstopperDataMapper.
''' </summary>
Public Class ShowstopperNodeDataMapper
    Implements IShowstopperNodeDataMapper

    Public Sub Save(writer As XmlWriter, item As Object) Implements IDataMapper.Save
        Dim showstoppers As ShowstopperNode = DirectCast(item, ShowstopperNode)
        writer.WriteStartElement("id")
        writer.WriteValue(showstoppers.Id)
        writer.WriteEndElement()
        writer.WriteStartElement("name")
        writer.WriteValue(showstoppers.Name)
        writer.WriteEndElement()
        writer.WriteStartElement("active")
        writer.WriteValue(showstoppers.Active)
        writer.WriteEndElement()

        ' Saving clears the node's dirty flag as a side effect.
        showstoppers.IsDirty = False
    End Sub

    Public Function Load(e As XElement) As ShowstopperNode Implements IShowstopperNodeDataMapper.Load
        Return DirectCast(Create(e), ShowstopperNode)
    End Function

    Private Function Create(e As XElement, Optional owner As Object = Nothing) As Object Implements IDataMapper.Create
        Dim _id As Integer
        ParseInteger(_id, e.Elements(XName.Get("id", "")).Value)
        ' The constructor needs the id, so it is parsed first; the name is filled in afterwards.
        Dim sho As New ShowstopperNode(_id, Nothing, True)

        ParseString(sho.Name, e.Elements(XName.Get("name", "")).Value)
        ParseBoolean(sho.Active, e.Elements(XName.Get("active", "")).Value)

        ' Reset after Name and Active are assigned so the loaded node starts clean.
        sho.IsDirty = False

        Return sho
    End Function

End Class
End Namespace
