' Saves and loads a motor update action, which holds a target motor, the name of a setting, the
' value to give it and that value's type. Save writes the value and the type's full name next to
' the setting name. Create resolves the type, converts the saved text to it, applies the setting,
' then appends the action to the goable recorded by Load. Load must run before Create.
Imports System
Imports System.Xml
Imports System.Xml.Linq
Imports Zenletix.SpikemarkCore.SpikemarkActions
Imports Zenletix.SpikemarkCore.Movements

Namespace Persistence.V3

    Public Class MotorUpdateActionDataMapper
        Implements IMotorUpdateActionDataMapper

        Dim _executor As IGoable

        Private _Show As Show

        Public Property Show() As Show Implements IMotorUpdateActionDataMapper.Show
            Get
                Return _Show
            End Get
            Set(ByVal value As Show)
                _Show = value
            End Set
        End Property

        Public Sub Save(ByVal writer As System.Xml.XmlWriter, ByVal item As Object) Implements IMotorUpdateActionDataMapper.Save
            Dim action As MotorUpdateAction = item
            writer.WriteStartElement("motorActionId")
            writer.WriteValue(action.Guid.ToString)
            writer.WriteEndElement()
            writer.WriteStartElement("motorId")
            ' An action with no motor is written with the empty GUID, so motorId always parses.
            If action.TargetMotor Is Nothing Then
                writer.WriteValue(System.Guid.Empty.ToString)
            Else
                writer.WriteValue(action.TargetMotor.ID.ToString)
            End If

            writer.WriteEndElement()
            writer.WriteStartElement("settingToChange")
            If action.SetActionableName Is Nothing Then
                writer.WriteValue("")
            Else
                writer.WriteValue(action.SetActionableName)
            End If

            writer.WriteEndElement()

            ' Missing values and types are written as empty elements, just as a missing name is,
            ' so every element Create reads is present.
            writer.WriteStartElement("settingValue")
            If action.SetPropertyValue Is Nothing Then
                writer.WriteValue("")
            Else
                writer.WriteValue(action.SetPropertyValue)
            End If

            writer.WriteEndElement()

            ' Only the type's full name is stored, without its assembly name.
            writer.WriteStartElement("settingType")
            If action.SetPropertyType Is Nothing Then
                writer.WriteValue("")
            Else
                writer.WriteValue(action.SetPropertyType.FullName)
            End If

            writer.WriteEndElement()

            action.IsDirty = False
        End Sub

        Function Load(ByVal e As System.Xml.Linq.XElement, ByVal executor As IGoable) As MotorUpdateAction Implements IMotorUpdateActionDataMapper.Load
            _executor = executor
            Return Create(e)

        End Function

        Function Create(ByVal e As System.Xml.Linq.XElement, Optional ByVal owner As Object = Nothing) As Object Implements IMotorUpdateActionDataMapper.Create
            Dim actionID As Guid
            XMLHelper.ParseGUID(actionID, e.Elements("motorActionId").Value)

            Dim motorID As Guid
            XMLHelper.ParseGUID(motorID, e.Elements("motorId").Value)

            ' The motor is found by ID; for an action saved without a motor, that ID is the empty
            ' GUID.
            Dim motor As Motor = Show.Stagehands.GetById(motorID)

            Dim action As New MotorUpdateAction(motor, actionID)
            ' Anything that fails while resolving the type, converting the value or applying the
            ' setting is swallowed, so the action is still created and attached, only without its
            ' setting.
            Try
                Dim sPropertyName As String = e.Elements("settingToChange").Value
                Dim sPropertyValue As String = e.Elements("settingValue").Value
                ' Type.GetType with a name that has no assembly part finds only types in the
                ' calling assembly or mscorlib; for any other type it returns Nothing, and the
                ' conversion below then throws into the Catch.
                Dim iPropertyType = Type.GetType(e.Elements("settingType").Value)

                ' Convert.ChangeType parses the text with the invariant culture.
                Dim newVal = Convert.ChangeType(sPropertyValue, iPropertyType, System.Globalization.CultureInfo.InvariantCulture)

                ' For example, settingType System.Int32 with settingValue 42 converts to the
                ' Integer 42, which is then applied under the saved setting name.
                action.SetProperty(sPropertyName, newVal)

            Catch ex As Exception

            End Try

            action.Executor = _executor
            ' _executor is set only by Load.
            _executor.Executees.Add(action)
            action.IsDirty = False

            Return action

        End Function
    End Class
End Namespace
