' Reads a run-cue fx action through the IDataMapper shape. Load casts the result of Create to
' IFXAction, and Create parses the debounce element into a local Double.
Imports System.Xml
Imports System.Xml.Linq

Namespace Persistence.V2
    Public Class RunCueDataMapper
        Implements IFxActionDataMapper

        Public Property Show As Show Implements IFxActionDataMapper.Show

        Public Sub Save(writer As XmlWriter, item As Object) Implements IDataMapper.Save
        End Sub

        Public Function Load(e As XElement) As FxActions.IFXAction Implements IFxActionDataMapper.Load
            Return CType(Create(e), FxActions.IFXAction)
        End Function

        Public Function Create(e As XElement, Optional owner As Object = Nothing) As Object Implements IDataMapper.Create
            Dim debounce As Double
            ' Descendants searches every depth below e, and Value takes the text of the first
            ' match.
            XMLHelper.ParseDouble(debounce, e.Descendants("debounce").Value)

            Return Nothing
        End Function
    End Class
End Namespace
