Imports System.Xml.Linq
Imports System.Xml.XPath

Namespace OpenSoundControl
''' <summary>
''' Commands have Parameters, Arguments, and Options (which are Arguments with standard values and are optional).
''' </summary>
Public Class CommandData

    Public Sub New(ByVal e As XElement)
        Me.New()
        ParseCommand(e)
    End Sub

    ''' <summary>
    ''' The Parameters, Arguments, and Options are defined in terms of a name ({}), the type or data type needed, and the default value.
    ''' </summary>
    Public Sub New()
        ' Without XML, Value stays Nothing until it is set, and MessageString then removes the
        ' name from the address.
        Me.Types = New List(Of DataTypes)
        Me.DefaultValue = ""
        Me.Name = ""
        Me.IsOptional = False
    End Sub

    Public Property Name As String

#Region "Properties that will be identical to command from library."


    Public Enum DataTypes
        osc_float
        osc_integer
        osc_string
    End Enum
    Public Property Types As List(Of DataTypes)
    Public Property DefaultValue As String

    ''' <value>Is a parameter or argument optional.</value>
    Public Property IsOptional As Boolean

#End Region

    ''' <value>Value that is sent when the command is run.</value>
    Public Property Value As String

    Private Sub ParseCommand(param As XElement)
        ' Missing child elements pass Nothing to the parse helpers.
        XMLHelper.ParseString(Me.Name, param.Elements("name").Value)

        ' Add the data types.
        Dim dataType = param.Descendants("dataType")
        ' Descendants also picks up dataType elements nested at any depth.
        Me.GetDataTypes(dataType)

        XMLHelper.ParseString(Me.DefaultValue, param.Elements("default").Value)
        ' Value is copied from the default only once, so later changes to DefaultValue do not
        ' affect it. An untouched value therefore sends the default.
        Me.Value = Me.DefaultValue

        XMLHelper.ParseBoolean(Me.IsOptional, param.Elements("optional").Value)
        XMLHelper.ParseString(Me.Description, param.Elements("description").Value)
    End Sub

    Private Const FLOAT_DT As String = "float"
    Private Const INTEGER_DT As String = "integer"
    Private Const STRING_DT As String = "string"


    ''' <summary>
    ''' Parse the different data types from the XML file.
    ''' </summary>
    Private Sub GetDataTypes(e As IEnumerable(Of XElement))
        Dim dataTypeXml As XElement
        Dim dt As String
        ' Matching is exact text. Unknown names such as "double" are skipped silently, and a
        ' repeated type is added again.
        For Each dataTypeXml In e
            XMLHelper.ParseString(dt, dataTypeXml.Value)

            Select Case dt
                Case FLOAT_DT
                    Me.Types.Add(DataTypes.osc_float)
                Case INTEGER_DT
                    Me.Types.Add(DataTypes.osc_integer)
                Case STRING_DT
                    Me.Types.Add(DataTypes.osc_string)
            End Select
        Next
    End Sub


#Region "Additional Properties that make it easier to set the command directly in the project"
    Public Property Description As String
#End Region
End Class
End Namespace
