' Writes and restores the actions attached to each of an Fx's four inputs. Save writes the owning
' Fx's ID, then one inputN element per action, and the action's runtime type picks the sub-mapper
' that writes the element's contents. Load finds the Fx in Show by that ID, and for each inputN
' element Create reads its "type" text and hands the element to the matching sub-mapper; the
' result is appended to that input's list. Show and the sub-mapper properties must be set before
' Save or Load runs.
Imports System.Xml
Imports System.Xml.Linq
Imports Zenletix.SpikemarkCore.FxActions

Namespace Persistence.V2
    Public Class FxBaseActionDataMapper
        Implements IFxBaseActionDataMapper

        Public Property Show As Show Implements IFxBaseActionDataMapper.Show
        Public Property ActivateFxOutputMapper As IFxActionDataMapper Implements IFxBaseActionDataMapper.ActivateFxOutputMapper
        Public Property DeactivateStagehandMapper As IFxActionDataMapper Implements IFxBaseActionDataMapper.DeactivateStagehandMapper
        Public Property DisableFxOutputMapper As IFxActionDataMapper Implements IFxBaseActionDataMapper.DisableFxOutputMapper
        Public Property RunCueMapper As IFxActionDataMapper Implements IFxBaseActionDataMapper.RunCueMapper
        Public Property RunNextCueMapper As IFxActionDataMapper Implements IFxBaseActionDataMapper.RunNextCueMapper
        Public Property SoftStopMapper As IFxActionDataMapper Implements IFxBaseActionDataMapper.SoftStopMapper

        Sub Save(ByVal writer As XmlWriter, ByVal item As Object) Implements IDataMapper.Save
            Dim fx = DirectCast(item, Fx)
            writer.WriteStartElement("ownerFx")
            writer.WriteValue(fx.ID.ToString)
            writer.WriteEndElement() 'fxID

            ' Each action gets its own input1 wrapper, so one input can hold several actions, and
            ' the element name records which input list it goes back into on Load.
            For Each fxAction In fx.Input1Actions
                writer.WriteStartElement("input1")
                PersistInputActions(fxAction, writer)

                writer.WriteEndElement()
            Next

            For Each fxAction In fx.Input2Actions
                writer.WriteStartElement("input2")
                PersistInputActions(fxAction, writer)

                writer.WriteEndElement()
            Next

            For Each fxAction In fx.Input3Actions
                writer.WriteStartElement("input3")
                PersistInputActions(fxAction, writer)

                writer.WriteEndElement()
            Next

            For Each fxAction In fx.Input4Actions
                writer.WriteStartElement("input4")
                PersistInputActions(fxAction, writer)

                writer.WriteEndElement()
            Next
        End Sub

        Sub Load(e As XElement) Implements IFxBaseActionDataMapper.Load
            Dim action As IFXAction = Nothing
            Dim ownerFx As Guid
            ' VB's Value on a sequence of elements takes the first match's text, and Descendants
            ' searches the whole subtree below e.
            XMLHelper.ParseGUID(ownerFx, e.Descendants("ownerFx").Value)
            Dim fx As Fx = Show.Stagehands.GetById(ownerFx)

            ' The flag is captured before any action is added and written back at the end, so a
            ' load leaves IsDirty as it was whatever the Add calls do to it.
            Dim isFxDirty = fx.IsDirty

            Dim nodes = e.Descendants("input1")
            For Each node In nodes
                action = Create(node)
                ' Create returns Nothing when the type text matches no case, so such elements are
                ' skipped instead of being added.
                If action IsNot Nothing Then
                    fx.AddInput1Action(action)
                End If
            Next

            nodes = e.Descendants("input2")
            For Each node In nodes
                action = Create(node)
                If action IsNot Nothing Then
                    fx.AddInput2Action(action)
                End If
            Next

            nodes = e.Descendants("input3")
            For Each node In nodes
                action = Create(node)
                If action IsNot Nothing Then
                    fx.AddInput3Action(action)
                End If
            Next

            nodes = e.Descendants("input4")
            For Each node In nodes
                action = Create(node)
                If action IsNot Nothing Then
                    fx.AddInput4Action(action)
                End If
            Next

            fx.IsDirty = isFxDirty

        End Sub

        ''' <summary>
        ''' Matching on the type text is exact and case-sensitive: "runCueAction" goes to
        ''' RunCueMapper, while "RunCueAction" matches no case and returns Nothing. Each sub-mapper
        ''' is handed this mapper's Show just before its Load runs.
        ''' </summary>
        Private Function Create(e As XElement, Optional owner As Object = Nothing) As Object Implements IDataMapper.Create

            Dim action As IFXAction = Nothing
            Dim actionType As String = Nothing
            XMLHelper.ParseString(actionType, e.Descendants("type").Value)

            Select Case actionType
                Case "deactivateStagehandAction"
                    Me.DeactivateStagehandMapper.Show = Me.Show
                    action = Me.DeactivateStagehandMapper.Load(e)
                Case "softStopStagehandAction"
                    Me.SoftStopMapper.Show = Me.Show
                    action = Me.SoftStopMapper.Load(e)
                Case "runCueAction"
                    Me.RunCueMapper.Show = Me.Show
                    action = Me.RunCueMapper.Load(e)
                Case "runNextCueAction"
                    Me.RunNextCueMapper.Show = Me.Show
                    action = Me.RunNextCueMapper.Load(e)
                Case "activateOutputAction"
                    Me.ActivateFxOutputMapper.Show = Me.Show
                    action = Me.ActivateFxOutputMapper.Load(e)
                Case "disableFXOutputAction"
                    Me.DisableFxOutputMapper.Show = Me.Show
                    action = Me.DisableFxOutputMapper.Load(e)
            End Select
            Return action
        End Function

        ''' <summary>
        ''' Select Case on a Type compares with =, so only the exact runtime types listed match; a
        ''' subclass of a listed type falls through every case.
        ''' </summary>
        Private Sub PersistInputActions(action As IFXAction, writer As XmlWriter)
            Select Case action.GetType()
                Case GetType(ActivateOutputFxAction)
                    Me.ActivateFxOutputMapper.Save(writer, action)
                Case GetType(DeactivateStagehandFxAction)
                    Me.DeactivateStagehandMapper.Save(writer, action)
                Case GetType(DisableFXOutputAction)
                    Me.DisableFxOutputMapper.Save(writer, action)
                Case GetType(SoftStopStagehandFxAction)
                    Me.SoftStopMapper.Save(writer, action)
            End Select
        End Sub
    End Class
End Namespace
