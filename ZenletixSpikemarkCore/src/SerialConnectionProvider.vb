' Creates serial connections and maps integer ids to serial port names, keeping a copy of the
' starting mapping as the default. The parameterless form maps ids 0 through 4 to five COM ports
' with auto reconnect off. CreateConnection builds a ConnectionSerial for a given port name using
' the provider's auto reconnect setting.
Partial Public Class SerialConnectionProvider : Inherits ConnectionProviderBase

    Private _idToAddressMapping As Dictionary(Of Integer, String)
    Private _defaultAddressMapping As Dictionary(Of Integer, String)

#Region "Constructors"
    Public Sub New()
        Me.New(New Dictionary(Of Integer, String) From {
               {0, "COM104"},
               {1, "COM100"},
               {2, "COM101"},
               {3, "COM102"},
               {4, "COM103"}}, False)
    End Sub

    Public Sub New(idToPortMapping As Dictionary(Of Integer, String), Optional autoReconnect As Boolean = False)
        Me._idToAddressMapping = idToPortMapping
        ' Copied, so later edits to the caller's dictionary, or a replaced IdToAddressMapping,
        ' leave the default unchanged.
        Me._defaultAddressMapping = New Dictionary(Of Integer, String)(idToPortMapping)
        Me.AutoReconnectToggle = autoReconnect
    End Sub
#End Region

    Public Overrides Property IdToAddressMapping As Dictionary(Of Integer, String)
        Get
            Return Me._idToAddressMapping
        End Get
        Set(value As Dictionary(Of Integer, String))
            Me._idToAddressMapping = value
        End Set
    End Property

    Protected Overrides ReadOnly Property DefaultAddressMapping As Dictionary(Of Integer, String)
        Get
            Return Me._defaultAddressMapping
        End Get
    End Property

    Public Overrides Function CreateConnection(address As String) As IConnection
        Return New ConnectionSerial(address) With {
            .IsAutoReconnect = Me.AutoReconnectToggle
        }
    End Function
End Class
