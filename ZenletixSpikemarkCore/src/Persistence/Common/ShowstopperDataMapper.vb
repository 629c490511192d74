' Saves a Showstopper as a sequence of showstopperNode elements and rebuilds one from them. Each
' node's contents are handled by ShowstopperNodeMapper, which must be set before either call.
Imports System.Xml
Imports System.Xml.Linq

Namespace Persistence.Common
Public Class ShowstopperDataMapper
    Implements IShowstopperDataMapper

    Public Property ShowstopperNodeMapper As IShowstopperNodeDataMapper Implements IShowstopperDataMapper.ShowstopperNodeMapper

    Public Sub Save(writer As XmlWriter, item As Object) Implements IDataMapper.Save
        Dim showstopper As Showstopper = TryCast(item, Showstopper)
        ' Any item that is not a Showstopper writes nothing.
        If showstopper IsNot Nothing Then
            For Each showstopperItem In showstopper.Nodes
                writer.WriteStartElement("showstopperNode")
                ShowstopperNodeMapper.Save(writer, showstopperItem.Value)
                writer.WriteEndElement()
            Next
        End If
    End Sub

    Public Function Load(e As XElement) As Showstopper Implements IShowstopperDataMapper.Load
        Return DirectCast(Create(e), Showstopper)
    End Function

    Private Function Create(e As XElement, Optional owner As Object = Nothing) As Object Implements IDataMapper.Create
        Dim showstopper As New Showstopper

        Dim stE As IEnumerable(Of XElement) = e.Descendants(XName.Get("showstopperNode", ""))
        For Each oE As XElement In stE
            Dim s As ShowstopperNode = ShowstopperNodeMapper.Load(oE)
            ' Nodes are keyed by their Id, so a later node with the same Id replaces an earlier
            ' one.
            showstopper.Nodes(s.Id) = s
        Next

        ' Cleared after all nodes are added, so a freshly loaded showstopper counts as unchanged.
        showstopper.IsDirty = False

        Return showstopper
    End Function

End Class
End Namespace
