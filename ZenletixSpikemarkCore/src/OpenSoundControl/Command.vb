Imports System.Xml.Linq
Imports System.Xml.XPath

Namespace OpenSoundControl
''' <summary>
''' A command instance keeps the original data for the command (Name, Address, Parameters) plus the data specific to the way the command is used (parameter and argument values).
''' </summary>
Public Class Command

    Public Sub New(ByVal e As XElement)
        Me.New()
        LoadCommand(e)
    End Sub

    Sub New()
        Me.Name = ""
        Me.Address = ""
        Me.Parameters = New List(Of CommandData)
        Me.Arguments = New List(Of CommandData)
    End Sub


    Public Property Name As String

#Region "Properties that will be identical to command from library."
    Public Property Address As String

    Public Property Parameters As List(Of CommandData)

    Public Property Arguments As List(Of CommandData)
#End Region

    ''' <summary>
    ''' Value reads the first matching child, or Nothing when the element is absent.
    ''' </summary>
    Private Sub LoadCommand(ByVal e As XElement)
        XMLHelper.ParseString(Me.Name, e.Elements("name").Value)
        XMLHelper.ParseString(Me.Address, e.Elements("address").Value)

        ' Load Parameters
        Dim paramsXml As IEnumerable(Of XElement) = e.Descendants("parameter")
        ' Descendants searches the whole command, so nested parameter elements are collected as
        ' well. Document order becomes the replacement order in MessageString.
        For Each paramXml As XElement In paramsXml
            Me.Parameters.Add(New CommandData(paramXml))
        Next

        ' Load Arguments
        Dim argsXml As IEnumerable(Of XElement) = e.Descendants("argument")
        For Each argXml As XElement In argsXml
            Me.Arguments.Add(New CommandData(argXml))
        Next
    End Sub

    ''' <summary>
    ''' Creates the OSC message based on the address and arguments.
    ''' </summary>
    ''' <remarks>The order of the operations is important here because Parameters are always inserted into the Arguments.</remarks>
    Public Function MessageString() As String
        ' Names are replaced as plain substrings. Because parameters run first, a parameter value
        ' that contains an argument name gets replaced by that argument, but argument values are
        ' never scanned for parameter names.
        Dim msgStr As String = Me.Address

        ' Parameters
        For Each param As CommandData In Me.Parameters.ToList
            ' An empty Name makes Replace throw. A Value of Nothing removes the name.
            msgStr = msgStr.Replace(param.Name, param.Value)
        Next

        ' Arguments
        For Each arg As CommandData In Me.Arguments.ToList
            msgStr = msgStr.Replace(arg.Name, arg.Value)
        Next

        ' Remove the Arguments decorations ({}).
        msgStr = msgStr.Replace("{", "")
        msgStr = msgStr.Replace("}", "")

        ' Messages will be in a comma delimited list.
        msgStr = msgStr.Replace("[", ",")
        msgStr = msgStr.Replace("]", "")

        Return msgStr
    End Function

End Class
End Namespace
