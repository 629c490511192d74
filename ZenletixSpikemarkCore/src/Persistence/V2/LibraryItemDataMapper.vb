' Saves and restores a machine library item. Save writes an item element holding the name, the
' thumbnail as base64 and the motor, whose contents MotorMapper writes. Create loads the motor
' first, because the MachineLibraryItem constructor takes it, and then fills in the name and
' thumbnail.
Imports System.Xml
Imports System.Xml.Linq
Imports Zenletix.SpikemarkCore.MachineLibrary

Namespace Persistence.V2
    Public Class LibraryItemDataMapper
        Implements ILibraryItemDataMapper

        Public Property MotorMapper As IMotorDataMapper Implements ILibraryItemDataMapper.MotorMapper

        Public Sub Save(ByVal writer As XmlWriter, ByVal item As Object) Implements ILibraryItemDataMapper.Save
            Dim libraryItem = DirectCast(item, MachineLibraryItem)
            writer.WriteStartElement("item")
            writer.WriteStartElement("name")
            writer.WriteValue(libraryItem.Name)
            writer.WriteEndElement() 'NAME

            writer.WriteStartElement("thumbnail")
            ' WriteBase64 encodes the whole byte array, so Thumbnail must not be Nothing here.
            writer.WriteBase64(libraryItem.Thumbnail, 0, libraryItem.Thumbnail.Count)
            writer.WriteEndElement() 'Thumbnail

            writer.WriteStartElement("motor")
            Me.MotorMapper.Save(writer, libraryItem.Motor)
            writer.WriteEndElement() 'MOTOR
            writer.WriteEndElement() 'item
        End Sub

        Public Function Load(e As XElement) As MachineLibraryItem Implements ILibraryItemDataMapper.Load
            Return DirectCast(Create(e), MachineLibraryItem)
        End Function

        Private Function Create(e As XElement, Optional owner As Object = Nothing) As Object Implements IDataMapper.Create
            ' First throws InvalidOperationException if e has no motor element anywhere below it.
            Dim motor = Me.MotorMapper.Load(e.Descendants("motor").First)
            Dim machineItem As New MachineLibraryItem(motor)
            ' Elements reads only direct children, so e must be the item element itself and not an
            ' ancestor of it.
            XMLHelper.ParseString(machineItem.Name, e.Elements("name").Value)

            Dim thumbnail = machineItem.Thumbnail
            ' The thumbnail goes through a local and is assigned back, so the item's Thumbnail is
            ' replaced by the parsed bytes.
            XMLHelper.ParseByteArray(thumbnail, e.Elements("thumbnail").Value)
            machineItem.Thumbnail = thumbnail

            Return machineItem
        End Function
    End Class

End Namespace
