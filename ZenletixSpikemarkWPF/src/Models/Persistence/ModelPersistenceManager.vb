' Saves and restores the stagehand tag set as XML for the settings system. ModelPersistenceManager
' writes a tags element around the tag manager held by ModelManager.Instance. On load, it replaces
' that manager with one rebuilt from the first tags element found. TagManagerDataMapper does the
' per-tag work: it writes each tag's name, color and tagged stagehand IDs, and when reading it
' resolves those IDs against the stagehand list passed to the constructor.
Imports System.Xml
Imports System.Xml.Linq
Imports Zenletix.SpikemarkCore
Imports Zenletix.SpikemarkCore.Persistence
Imports Zenletix.SpikemarkWPF.ViewModels
Imports Zenletix.SpikemarkWPF.ViewModels.Stagehands

Namespace Models.Persistence
    Public Class ModelPersistenceManager
        Implements ISettings

        ''' <summary>
        ''' The mapper gets the same stagehand list, which it needs to match saved IDs to live
        ''' stagehands during Load.
        ''' </summary>
        Public Sub New(stagehandSource As IList(Of StagehandVM))
            Me.StagehandSource = stagehandSource
            TagManagerMapper = New TagManagerDataMapper
            TagManagerMapper.StagehandSource = StagehandSource
        End Sub


        Public Property StagehandSource As IList(Of StagehandVM)

        Public Property TagManagerMapper As TagManagerDataMapper


        Public Sub Save(writer As XmlWriter) Implements ISettings.Save
            writer.WriteStartElement("tags")
            TagManagerMapper.Save(writer, ModelManager.Instance.StagehandTagManager)
            writer.WriteEndElement()
        End Sub

        Public Sub Load(doc As XDocument) Implements ISettings.Load

            Dim tags = doc.Descendants(XName.Get("tags", ""))
            ' With no tags element, the current tag manager is left untouched.
            If tags.Any Then
                ModelManager.Instance.StagehandTagManager = TagManagerMapper.Create(tags.First)
            End If
        End Sub
    End Class

    Public Class TagManagerDataMapper
        Implements IDataMapper

        Public Property StagehandSource As Zenletix.DataStructures.UniqueObservableList(Of StagehandVM)

        Public Sub Save(writer As XmlWriter, item As Object) Implements IDataMapper.Save
            Dim tagManager = DirectCast(item, StagehandTagManager)

            For Each t In tagManager.Tags.ToList
                ' The tag returned by AllStagehandsTag is matched by name and skipped, and so is
                ' any other tag with the same name.
                If t.Name <> tagManager.AllStagehandsTag.Name Then
                    writer.WriteStartElement("tag")
                    writer.WriteStartElement("name")
                    writer.WriteValue(t.Name)
                    writer.WriteEndElement()
                    writer.WriteStartElement("color")
                    writer.WriteValue(t.Color)
                    writer.WriteEndElement()

                    For Each s In t.TaggedItems
                        writer.WriteStartElement("stagehand")
                        writer.WriteValue(s.ID.ToString)
                        writer.WriteEndElement()
                    Next

                    writer.WriteEndElement()
                End If
            Next

            ' Marks the manager clean only after the loop finishes; if the writer throws first,
            ' IsDirty keeps its old value.
            tagManager.IsDirty = False
        End Sub

        Public Function Create(e As XElement, Optional owner As Object = Nothing) As Object Implements IDataMapper.Create
            Dim tagManager = New StagehandTagManager(StagehandSource)

            Dim tags = e.Descendants(XName.Get("tag", ""))
            For Each t As XElement In tags
                Dim newTag = New Tag(Of StagehandVM)("My Tag", TagBase.DEFAULT_COLOR)
                XMLHelper.ParseString(newTag.Name, t.Elements(XName.Get("name")).Value)
                XMLHelper.ParseString(newTag.Color, t.Elements(XName.Get("color")).Value)

                tagManager.AddNewTag(newTag)

                'Pull Stagehands for this tag
                Dim stagehandIDs = t.Descendants(XName.Get("stagehand"))
                For Each idNode As XElement In stagehandIDs
                    Dim id As Guid = Nothing
                    XMLHelper.ParseGUID(id, idNode.Value)

                    ' IDs with no matching stagehand in the source list are dropped silently
                    ' rather than failing the load.
                    Dim matchingStagehand = StagehandSource.FirstOrDefault(Function(vm) vm.ID = id)
                    If matchingStagehand IsNot Nothing Then
                        tagManager.TagStagehand(newTag, matchingStagehand)
                    End If
                Next
            Next

            ' Reset after the rebuild so the loaded manager starts out unmodified.
            tagManager.IsDirty = False

            Return tagManager
        End Function
    End Class
End Namespace
