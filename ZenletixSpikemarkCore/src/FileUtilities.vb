Imports System.Text.Json
Imports System.Threading.Tasks

''' <summary>Contains utility methods for working with files on disk.</summary>
Friend Module FileUtilities
    ''' <summary>Serializes an object to a file.</summary>
    ''' <param name="filePath">The path to the file to serialize to.</param>
    ''' <param name="obj">The object to serialize.</param>
    ''' <typeparam name="T">The type of the object to serialize.</typeparam>
    Public Sub SerializeObjectToFile(Of T)(ByVal filePath As String, ByVal obj As T)
        ' This serializes as the declared type T, so members that exist only on a derived runtime
        ' type are left out.
        Dim json As String = JsonSerializer.Serialize(obj)
        IO.File.WriteAllText(filePath, json)
    End Sub

    ''' <summary>Deserializes an object from a file.</summary>
    ''' <param name="filePath">The path to the file to deserialize from.</param>
    ''' <typeparam name="T">The type of the object to deserialize.</typeparam>
    ''' <returns>The deserialized object.</returns>
    Public Function DeserializeObjectFromFile(Of T)(ByVal filePath As String) As T
        Dim json As String = IO.File.ReadAllText(filePath)
        ' A file holding JSON null returns Nothing, and an empty file throws JsonException.
        Return JsonSerializer.Deserialize(Of T)(json)
    End Function

    ''' <summary>Serializes an object to a file asynchronously.</summary>
    ''' <param name="filePath">The path to the file to serialize to.</param>
    ''' <param name="obj">The object to serialize.</param>
    ''' <typeparam name="T">The type of the object to serialize.</typeparam>
    ''' <returns>A task that represents the asynchronous operation.</returns>
    Public Async Function SerializeObjectToFileAsync(Of T)(ByVal filePath As String, ByVal obj As T) As Task

        ' File.Create truncates an existing file before writing, so a serialization failure leaves
        ' it empty or partial. Using closes the stream either way.
        Using stream As IO.FileStream = IO.File.Create(filePath)
            Await JsonSerializer.SerializeAsync(stream, obj)
        End Using

    End Function

    ''' <summary>Deserializes an object from a file asynchronously.</summary>
    ''' <param name="filePath">The path to the file to deserialize from.</param>
    ''' <typeparam name="T">The type of the object to deserialize.</typeparam>
    ''' <returns>A task that represents the asynchronous operation. The task's result is the deserialized object.</returns>
    Public Async Function DeserializeObjectFromFileAsync(Of T)(ByVal filePath As String) As Task(Of T)
        Using stream As IO.FileStream = IO.File.OpenRead(filePath)
            ' Awaiting inside Using keeps the stream open until reading finishes.
            Return Await JsonSerializer.DeserializeAsync(Of T)(stream)
        End Using
    End Function
End Module
