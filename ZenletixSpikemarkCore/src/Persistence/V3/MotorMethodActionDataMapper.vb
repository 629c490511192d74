' Saves and loads a motor method action, which names a motor and the setting to invoke on it. Load
' records the goable that will run the action. Create rebuilds the action from the saved IDs,
' applies the setting name and appends the action to that goable's Executees. Save writes into an
' element the caller has opened and marks the action clean.
Imports System
Imports System.Xml
Imports System.Xml.Linq
Imports Zenletix.SpikemarkCore.SpikemarkActions
Imports Zenletix.SpikemarkCore.Movements

Namespace Persistence.V3

    Public Class MotorMethodActionDataMapper
        Implements IMotorMethodActionDataMapper

        Dim _executor As IGoable

        Private _Show As Show

        Public Property Show() As Show Implements IMotorMethodActionDataMapper.Show
            Get
                Return _Show
            End Get
            Set(ByVal value As Show)
                _Show = value
            End Set
        End Property

        Public Sub Save(ByVal writer As System.Xml.XmlWriter, ByVal item As Object) Implements IMotorMethodActionDataMapper.Save
            Dim action As MotorMethodAction = item
            writer.WriteStartElement("motorActionId")
            writer.WriteValue(action.Guid.ToString)
            writer.WriteEndElement()
            writer.WriteStartElement("motorId")
            ' An action without a target motor is saved with the empty GUID, so the motorId
            ' element is always there for Create to parse.
            If action.TargetMotor Is Nothing Then
                writer.WriteValue(System.Guid.Empty.ToString)
            Else
                writer.WriteValue(action.TargetMotor.ID.ToString)
            End If

            writer.WriteEndElement()
            writer.WriteStartElement("settingToChange")
            ' A missing setting name is written as an empty element rather than left out.
            If action.SetActionableName Is Nothing Then
                writer.WriteValue("")
            Else
                writer.WriteValue(action.SetActionableName)
            End If

            writer.WriteEndElement()

            action.IsDirty = False
        End Sub

        Function Load(ByVal e As System.Xml.Linq.XElement, ByVal executor As IGoable) As MotorMethodAction Implements IMotorMethodActionDataMapper.Load
            _executor = executor
            Return Create(e)

        End Function

        Function Create(ByVal e As System.Xml.Linq.XElement, Optional ByVal owner As Object = Nothing) As Object Implements IMotorMethodActionDataMapper.Create
            Dim actionID As Guid
            XMLHelper.ParseGUID(actionID, e.Elements("motorActionId").Value)

            Dim motorID As Guid
            XMLHelper.ParseGUID(motorID, e.Elements("motorId").Value)

            ' The motor is found by ID; for an action saved without a motor, that ID is the empty
            ' GUID.
            Dim motor As Motor = Show.Stagehands.GetById(motorID)

            Dim action As New MotorMethodAction(motor, actionID)
            ' Any exception from reading or applying the setting name is swallowed, so the action
            ' is still created and attached, only without the setting applied.
            Try
                Dim sPropertyName As String = e.Elements("settingToChange").Value

                ' A method action takes only a name, so Nothing is passed as its value.
                action.SetProperty(sPropertyName, Nothing)

            Catch ex As Exception

            End Try

            action.Executor = _executor
            ' _executor is set only by Load, so Create must follow it.
            _executor.Executees.Add(action)
            action.IsDirty = False

            Return action

        End Function
    End Class

End Namespace
