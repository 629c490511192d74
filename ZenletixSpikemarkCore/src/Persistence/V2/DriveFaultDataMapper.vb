' Maps a DriveFaults record to and from XML as four child elements: fault, timeStamp, cueNumber
' and visable. Save writes only the children, so the caller must already have opened the enclosing
' element. Load casts the object built by Create, which reads the same element names back.
Imports System.Xml
Imports System.Xml.Linq

Namespace Persistence.V2
    Public Class DriveFaultDataMapper : Implements IDriveFaultDataMapper

        Public Sub New()
        End Sub

        Public Sub Save(writer As XmlWriter, item As Object) Implements IDriveFaultDataMapper.Save
            Dim driveFaults = CType(item, DriveFaults)

            writer.WriteStartElement("fault")
            writer.WriteValue(driveFaults.Fault)
            writer.WriteEndElement()
            writer.WriteStartElement("timeStamp")
            writer.WriteValue(driveFaults.TimeStamp)
            writer.WriteEndElement()
            writer.WriteStartElement("cueNumber")
            writer.WriteValue(driveFaults.CueNumber)
            writer.WriteEndElement()
            ' Element names here must stay identical to those Create reads, spelling included, or
            ' the values would not be found on load.
            writer.WriteStartElement("visable")
            writer.WriteValue(driveFaults.Visable)
            writer.WriteEndElement()
        End Sub

        Public Function Load(e As XElement) As DriveFaults Implements IDriveFaultDataMapper.Load
            Return CType(Create(e), DriveFaults)
        End Function

        ''' <summary>
        ''' The owner argument is not used. Each local starts at its type's default and is passed to
        ''' XMLHelper.ParseString with the text of the matching child; a missing child gives Nothing
        ''' as that text, since the VB XML axis .Value returns Nothing for an empty sequence.
        ''' </summary>
        Public Function Create(e As XElement, Optional owner As Object = Nothing) As Object Implements IDataMapper.Create
            Dim fault As String = ""
            Dim timeStamp As Date
            Dim cueNumber As Integer
            Dim visable As Boolean

            XMLHelper.ParseString(fault, e.<fault>.Value)
            XMLHelper.ParseString(timeStamp, e.<timeStamp>.Value)
            XMLHelper.ParseString(cueNumber, e.<cueNumber>.Value)
            XMLHelper.ParseString(visable, e.<visable>.Value)

            Return New DriveFaults(fault, timeStamp, cueNumber, visable)
        End Function
    End Class
End Namespace
