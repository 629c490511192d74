''' <summary>
''' Serial port wrapper: lists port names and opens a port by name and baud rate. It reads and
''' writes lines, reports buffered bytes, and raises DataReceived; the read and write timeouts,
''' NewLine and DTR are settable.
''' </summary>
Public Interface ISerialPort

    Function GetPortNames() As List(Of String)

    ' public properties

    Property ReadTimeout As Integer

    Property WriteTimeout As Integer

    Property NewLine As String

    ReadOnly Property IsOpen As Boolean

    Property DtrEnable As Boolean

    ' public methods

    Sub Open(port As String, baudRate As Integer)

    Sub Close()

    Sub Clear()

    Function BytesToRead() As Integer

    Function ReadLine() As String

    Sub WriteLine(data As String)

    ' public events

    Event DataReceived()

End Interface
