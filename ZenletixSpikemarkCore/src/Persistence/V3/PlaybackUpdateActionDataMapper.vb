' Persists an action that changes one named setting on a playback, and restores it under an
' executor. Save writes the action Guid, the target playback number (0 when there is none), the
' setting name, its value and its type's full name, using empty text for missing parts. Create
' looks up the playback by number and rebuilds the action. It then resolves the type, converts the
' stored text to that type and applies it through SetProperty, before attaching the action to the
' executor stored by Load.
Imports Zenletix.SpikemarkCore.SpikemarkActions
Imports System.Xml.Linq

Namespace Persistence.V3
Public Class PlaybackUpdateActionDataMapper
    Implements IPlaybackUpdateActionDataMapper
    ''' <summary>
    ''' Set by Load and read by Create, which attaches the new action to this executor; Create
    ''' relies on Load running first.
    ''' </summary>
    Private _executor As IGoable
    Property Show As Show Implements IPlaybackUpdateActionDataMapper.Show

    Public Sub Save(writer As Xml.XmlWriter, item As Object) Implements IDataMapper.Save
        Dim action = DirectCast(item, PlaybackUpdateAction)

        writer.WriteStartElement("playbackActionId")
        writer.WriteValue(action.Guid.ToString)
        writer.WriteEndElement()

        writer.WriteStartElement("playbackNumber")
        If action.TargetPlayback Is Nothing Then
            writer.WriteValue(0)
        Else
            writer.WriteValue(action.TargetPlayback.Number)
        End If
        writer.WriteEndElement()

		writer.WriteStartElement("settingToChange")
        If action.SetActionableName Is Nothing Then
            writer.WriteValue("")
        Else
            writer.WriteValue(action.SetActionableName)
        End If
        writer.WriteEndElement()

		writer.WriteStartElement("settingValue")
        If action.SetPropertyValue Is Nothing Then
            writer.WriteValue("")
        Else
            writer.WriteValue(action.SetPropertyValue)
        End If
        writer.WriteEndElement()

        writer.WriteStartElement("settingType")
        If action.SetPropertyType Is Nothing Then
            writer.WriteValue("")
        Else
            ' Only FullName is stored; on load the type is looked up in mscorlib, the calling
            ' assembly and then the other loaded assemblies.
            writer.WriteValue(action.SetPropertyType.FullName)
        End If
        writer.WriteEndElement()

        action.IsDirty = False
    End Sub

    Public Function Load(e As Xml.Linq.XElement, executor As IGoable) As PlaybackUpdateAction Implements IPlaybackUpdateActionDataMapper.Load
        _executor = executor
        Return Create(e)
    End Function

    Public Function Create(e As Xml.Linq.XElement, Optional owner As Object = Nothing) As Object Implements IDataMapper.Create

        Dim actionId As Guid
        ParseGUID(actionId, e.Elements("playbackActionId").Value)

        Dim playbackNumber As Integer

        ParseInteger(playbackNumber, e.Elements("playbackNumber").Value)

        Dim playback = Show.PlaybackManager.GetPlaybackByNumber(playbackNumber)

        Dim action As PlaybackUpdateAction = New PlaybackUpdateAction(playback, actionId)

        ' Any exception while resolving the type, converting the value or applying it is
        ' swallowed, so a bad setting still yields an action attached to the executor, just
        ' without that setting applied.
        Try

            Dim settingName As String
            Dim settingValue As String
            Dim settingType As Type
            Dim settingTypedValue As Object

            settingName = e.Elements("settingToChange").Value
            settingValue = e.Elements("settingValue").Value
            settingType = ResolveType(e.Elements("settingType").Value)
            ' Convert.ChangeType parses the text with the invariant culture, matching how the
            ' value was written.
            settingTypedValue = Convert.ChangeType(settingValue, settingType, System.Globalization.CultureInfo.InvariantCulture)

            'apply the setting
            action.SetProperty(settingName, settingTypedValue)

        Catch ex As Exception

        End Try

        'add to father  at creation time
        action.Executor = _executor
        _executor.Executees.Add(action)

        action.IsDirty = False
        Return action
    End Function

    ''' <summary>
    ''' Type.GetType handles assembly-qualified names and types in the calling assembly or core
    ''' library. The loop then tries each loaded assembly by full name, so a type whose assembly is
    ''' not yet loaded returns Nothing. For example, System.Double resolves on the first call.
    ''' </summary>
    Private Shared Function ResolveType(name As String) As Type
        Dim t As Type = System.Type.GetType(name)
        If t IsNot Nothing Then Return t
        For Each asm In AppDomain.CurrentDomain.GetAssemblies()
            t = asm.GetType(name)
            If t IsNot Nothing Then Return t
        Next
        Return Nothing
    End Function


End Class
End Namespace
