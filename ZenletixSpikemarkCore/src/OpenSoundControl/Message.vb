' Represents one Open Sound Control message: an address, an ordered list of typed arguments and a
' timestamp. A message is built in one of three ways: by setting the address and calling the
' Add*Argument methods, by parsing text with ParseString, or by parsing received bytes with the
' byte-array constructor. EncodeMessage joins the address, the type tag derived from the arguments
' and each argument's own encoding into one byte array. The argument list is shared state: the
' type tag, the encoded arguments, PrettyPrint and the equality operators all read it in insertion
' order, and adding an argument never removes earlier ones.
Imports System.Text

Namespace OpenSoundControl
    Public Class Message
        Inherits BaseComponent
        Private ReadOnly _nullCharacter As Char = Chr(0)

        ''' <summary>
        ''' Byte values matched against the type tag of a received message in ParseResponseString;
        ''' the blob tag is compared through BLOB_CHAR instead.
        ''' </summary>
        Private Const NULL_BYTE As Byte = &H0
        Private Const I_BYTE As Byte = &H69
        Private Const S_BYTE As Byte = &H73
        Private Const F_BYTE As Byte = &H66

        ''' <summary>
        ''' Type characters compared with each argument's TargetType, as IsNumericArgument does.
        ''' </summary>
        Public Const FLOAT_CHAR = "f"c
        Public Const INT_CHAR = "i"c
        Public Const STRING_CHAR = "s"c
        Public Const BLOB_CHAR = "b"c

        Private _address As OSCString = "/"
        ''' <summary>
        ''' ReadOnly and created here, so the list is never replaced; each argument goes to its end,
        ''' and that order is the order of the type tag and the encoded bytes.
        ''' </summary>
        Private ReadOnly _arguments As ArrayList = New ArrayList()
        Private _TimeStamp As Date

#Region "Constructors"
        Public Sub New(Optional addr As String = "/")
            Address = addr
            ' Messages built locally are stamped with the creation time; parsed messages take the
            ' time given to the other constructor.
            TimeStamp = DateTime.Now
        End Sub
        Public Sub New(responseBytes() As Byte, t As Date)
            TimeStamp = t
            ' TimeStamp is set before parsing, so it is kept even when parsing stops early on
            ' truncated bytes.
            ParseResponseString(responseBytes)
        End Sub
#End Region

#Region "Properties"
        Public Property Address As OSCString
            Get
                Return _address
            End Get
            Set(value As OSCString)
                ' An equal or invalid address is ignored without error, so the previous address
                ' stays and no change is notified.
                If value = _address Then Return
                If ValidAddress(value) = False Then Return

                _address = value
                NotifyPropertyChanged("Address")
                ' AddressString is derived from the address, so it is notified as well.
                NotifyPropertyChanged("AddressString")
            End Set
        End Property
        Public ReadOnly Property AddressString() As String
            Get
                Return _address.StripNull()
            End Get
        End Property
        Public ReadOnly Property AddressRoot() As String
            Get
                ' The address begins with "/", so splitting gives an empty first element and index
                ' 1 is the first path segment: "/cue/2/go" gives "cue".
                Return GetContainer(1)
            End Get
        End Property

        Public ReadOnly Property TypeTag() As OSCString
            Get
                If _arguments Is Nothing Then Return ""

                ' The tag is a comma followed by one character per argument, taken from each
                ' argument's TargetType; with no arguments it is just ",".
                Dim s As New StringBuilder()
                s.Append(",")

                For Each arg In _arguments
                    s.Append(arg.TargetType)
                Next

                Return s.ToString()
            End Get
        End Property
        Public ReadOnly Property EncodedArguments As Byte()
            Get
                If _arguments Is Nothing Then Return Nothing
                If _arguments.Count < 1 Then Return Nothing

                ' Each argument's bytes are appended in list order. Returns Nothing, not an empty
                ' array, when there are no arguments, which is why EncodeMessage checks the count
                ' first.
                Dim b() As Byte = _arguments(0).EncodedData
                For cpt = 1 To _arguments.Count - 1
                    b = b.Concat(_arguments(cpt).EncodedData).ToArray
                Next
                Return b
            End Get
        End Property
        Public ReadOnly Property NumberOfArguments As Integer
            Get
                Return _arguments.Count
            End Get
        End Property
        Public ReadOnly Property Arguments As ArrayList
            Get
                Return _arguments
            End Get
        End Property

        Public Property TimeStamp As Date
            Get
                Return _TimeStamp
            End Get
            Set(value As Date)
                _TimeStamp = value
            End Set
        End Property

#End Region

        Public Function GetContainer(ByVal index As Integer) As String
            ' Negative or too-large indexes give an empty string instead of an exception.
            If index < 0 Then Return ""

            Dim path As String() = Me.AddressString.Split("/"c)
            If index > path.Count - 1 Then Return ""

            Return path(index)
        End Function

        Public Function IsNumericArgument(index As Integer) As Boolean
            ' An index past the last argument returns False rather than throwing.
            If index > (NumberOfArguments - 1) Then Return False

            If Arguments(index).TargetType = FLOAT_CHAR Then Return True
            If Arguments(index).TargetType = INT_CHAR Then Return True

            Return False
        End Function


        ''' <summary>
        ''' Reads text of the form address followed by comma-separated values. For example,
        ''' "/cue/go,3,0.5,x" sets the address and appends an integer 3, a float 0.5 and a string
        ''' "x". Existing arguments are kept and the new ones appended.
        ''' </summary>
        Public Sub ParseString(msg As String)
            If msg Is Nothing Then Exit Sub
            If msg = "" Then Exit Sub
            ' Text not starting with "/" is ignored entirely, so no arguments are added.
            If msg.Substring(0, 1) <> "/" Then Exit Sub

            Dim items As String() = msg.Split(","c)
            ' If the setter rejects items(0), the old address remains while the values below are
            ' still appended.
            Me.Address = items(0)

            If items.Count > 1 Then
                For cpt = 1 To items.Count - 1
                    ' Empty items, as from "a,,b" or a trailing comma, are skipped.
                    If items(cpt) <> "" Then
                        Dim intTest As Integer
                        ' Integer is tried first so "3" becomes an integer argument. "3.5" fails
                        ' that and is parsed as a float with the invariant culture, so the decimal
                        ' separator is "." whatever the machine's locale.
                        If Integer.TryParse(items(cpt), intTest) Then
                            Me.AddIntArgument(intTest)
                        Else
                            Dim floatTest As Single
                            If Single.TryParse(items(cpt), Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, floatTest) Then
                                Me.AddFloatArgument(floatTest)
                            Else
                                Me.AddStringArgument(items(cpt))
                            End If
                        End If
                    End If
                Next
            End If
        End Sub


#Region "Add Arguments"
        ''' <summary>
        ''' Each Add method appends a new argument to the end of the list and returns it, so the
        ''' caller can set further properties such as RawBytes.
        ''' </summary>
        Public Function AddIntArgument(data As Integer) As Arguments.IntegerArgument
            Dim ia As Arguments.IntegerArgument = New Arguments.IntegerArgument(data)
            _arguments.Add(ia)
            Return ia
        End Function
        Public Function AddFloatArgument(data As Single) As Arguments.FloatArgument
            Dim fa As Arguments.FloatArgument = New Arguments.FloatArgument(data)
            _arguments.Add(fa)
            Return fa
        End Function
        Public Function AddStringArgument(data As String) As Arguments.StringArgument
            Dim sa As Arguments.StringArgument = New Arguments.StringArgument(data)
            _arguments.Add(sa)
            Return sa
        End Function
        Public Function AddBlobArgument(data As Byte()) As Arguments.BlobArgument
            Dim ba As Arguments.BlobArgument = New Arguments.BlobArgument(data)
            _arguments.Add(ba)
            Return ba
        End Function
#End Region


        Public Function EncodeMessage() As Byte()
            Dim b = ASCIIEncoding.ASCII.GetBytes(Address.ToString) ' Convert the address into a byte array
            b = b.Concat(ASCIIEncoding.ASCII.GetBytes(TypeTag.ToString)).ToArray ' Add the TypeTag to the array
            ' EncodedArguments is Nothing when there are no arguments, and Concat would throw on
            ' it, so the count is checked first.
            If NumberOfArguments > 0 Then
                b = b.Concat(EncodedArguments).ToArray ' Add the arguments to the array
            End If
            Return b  ' Return combined byte array
        End Function

        Public Function PrettyPrint() As String
            Dim out As String = AddressString
            For cpt = 0 To NumberOfArguments - 1
                ' Each argument's Data is joined with single spaces after the address, e.g.
                ' "/cue/go 3 0.5".
                out &= " " & Arguments(cpt).Data.ToString
            Next
            Return out
        End Function
        Public Overrides Function ToString() As String
            Return Address.StripNull & " with " & NumberOfArguments & " arguments"
        End Function


        Public Shared Operator =(m1 As Message, m2 As Message) As Boolean
            ' Messages are equal when the address, argument count, type tag and every argument's
            ' Data match in order; TimeStamp is not compared.
            If Not (m1.Address = m2.Address) Then Return False
            If m1.NumberOfArguments <> m2.NumberOfArguments Then Return False
            If Not (m1.TypeTag = m2.TypeTag) Then Return False

            For cpt = 0 To m1.NumberOfArguments - 1
                If (Not (m1.Arguments.Item(cpt).Data = m2.Arguments.Item(cpt).Data)) Then Return False
            Next
            Return True
        End Operator
        Public Shared Operator <>(m1 As Message, m2 As Message) As Boolean
            Return Not (m1 = m2)
        End Operator

        Private Function ValidAddress(addr As OSCString) As Boolean
            ' A valid address is non-empty and starts with "/".
            If addr = "" Then Return False
            If addr.ToString().Substring(0, 1) <> "/" Then Return False
            Return True
        End Function

#Region "Interpret incoming strings"
        ''' <summary>
        ''' Reads the byte layout: a null-terminated address, null padding, then a type tag starting
        ''' with a comma and padded to a multiple of 4 bytes, then each argument in tag order.
        ''' Parsing stops at the first argument with too few bytes, and the arguments already added
        ''' are kept.
        ''' </summary>
        Private Sub ParseResponseString(msg As Byte())
            ' Parse address
            If msg Is Nothing Then Exit Sub
            Dim addressBytes As Byte() = GetMessageChunk(msg, 0)
            Me.Address = System.Text.Encoding.ASCII.GetString(addressBytes)
            ' Only the address bytes are skipped here; its terminating null and padding are
            ' removed by TrimLeadingNull next.
            msg = msg.Skip(addressBytes.Length).ToArray

            'Remove null values
            msg = TrimLeadingNull(msg)

            Dim typeTag As Byte() = GetMessageChunk(msg, 0)
            ' The +1 counts the tag's terminating null, and the result is rounded up to a multiple
            ' of 4. ",if" is 3 bytes, giving 4; ",iff" is 4 bytes, giving 5 and then 8.
            Dim byteIndex As Integer = typeTag.Length + 1
            If byteIndex Mod 4 = 1 Then
                byteIndex += 3
            ElseIf byteIndex Mod 4 = 2 Then
                byteIndex += 2
            ElseIf byteIndex Mod 4 = 3 Then
                byteIndex += 1
            End If
            msg = msg.Skip(byteIndex).ToArray()

            Dim argumentBytes() As Byte = New Byte() {}
            ' Starting at 1 skips the comma, so each remaining tag byte selects one argument.
            For cpt = 1 To typeTag.Length - 1
                Dim argumentSize As Integer = 0
                If typeTag(cpt) = I_BYTE Then
                    argumentBytes = GetLeadingBytes(msg)
                    If argumentBytes.Length < 4 Then Exit Sub
                    ' Integers and floats on the wire are big-endian; reversing the 4 bytes suits
                    ' BitConverter on a little-endian machine. The unreversed bytes are kept in
                    ' RawBytes.
                    Me.AddIntArgument(BitConverter.ToInt32(argumentBytes.Reverse.ToArray, 0)).RawBytes = argumentBytes
                    argumentSize = 4
                ElseIf typeTag(cpt) = F_BYTE Then
                    argumentBytes = GetLeadingBytes(msg)
                    If argumentBytes.Length < 4 Then Exit Sub
                    Me.AddFloatArgument(BitConverter.ToSingle(argumentBytes.Reverse.ToArray, 0)).RawBytes = argumentBytes
                    argumentSize = 4
                ElseIf typeTag(cpt) = S_BYTE Then
                    argumentBytes = GetMessageChunk(msg, 0)
                    Me.AddStringArgument(System.Text.Encoding.ASCII.GetString(argumentBytes)).RawBytes = argumentBytes

                    ' A string occupies its text, one terminating null and padding to a multiple
                    ' of 4: "abc" takes 4 bytes, "abcd" takes 8.
                    argumentSize = argumentBytes.Length + 1
                    If argumentSize Mod 4 = 1 Then
                        argumentSize += 3
                    ElseIf argumentSize Mod 4 = 2 Then
                        argumentSize += 2
                    ElseIf argumentSize Mod 4 = 3 Then
                        argumentSize += 1
                    End If
                ElseIf typeTag(cpt) = Asc(BLOB_CHAR) Then
                    argumentBytes = GetLeadingBytes(msg)
                    If argumentBytes.Length < 4 Then Exit Sub
                    ' The blob starts with a 4-byte big-endian length; a negative length, or one
                    ' longer than the bytes left after it, stops parsing.
                    Dim blobSize As Integer = BitConverter.ToInt32(argumentBytes.Reverse.ToArray, 0)
                    If blobSize < 0 OrElse msg.Length - 4 < blobSize Then Exit Sub
                    Me.AddBlobArgument(msg.Skip(4).Take(blobSize).ToArray())
                    ' Size field plus data, rounded up to a multiple of 4.
                    argumentSize = 4 + blobSize
                    If argumentSize Mod 4 <> 0 Then argumentSize += 4 - (argumentSize Mod 4)
                End If

                argumentBytes = New Byte() {}
                ' A tag other than i, f, s or b leaves argumentSize at 0, so it consumes no bytes.
                msg = msg.Skip(argumentSize).ToArray()
            Next
        End Sub
        Private Function GetMessageChunk(msg As Byte(), startIndex As Integer) As Byte()
            If msg Is Nothing Then Return Nothing
            ' An empty array or an out-of-range start gives an empty chunk.
            If startIndex < 0 OrElse startIndex >= msg.Length Then Return New Byte() {}
            Dim ret As Byte() = New Byte() {}
            Dim found As Boolean = False
            Dim index As Integer = startIndex
            ' The byte at startIndex is copied before any null test, so the chunk holds at least
            ' that byte. Copying then stops before the next null byte or at the end of the array,
            ' and that null is not included.
            Dim current As Byte = msg(startIndex)

            Do While Not found
                ' Copy into return array
                ret = ret.Concat({current}).ToArray

                ' Increment index
                index += 1

                ' Check for end of array
                If index >= msg.Length Then
                    found = True
                Else
                    current = msg(index)
                End If

                ' We've found the end of the chunk
                If current = NULL_BYTE Then
                    found = True
                End If
            Loop

            Return ret
        End Function

        Private Function TrimLeadingNull(msg As Byte()) As Byte()
            Dim index As Integer = 0
            Dim found As Boolean = False
            ' Skips every null at the front; an array of only nulls becomes empty.
            Do While Not found
                If index >= msg.Length Then
                    found = True
                ElseIf msg(index) = NULL_BYTE Then
                    index += 1
                Else
                    found = True
                End If
            Loop

            Return msg.Skip(index).ToArray()
        End Function

        ''' <summary>
        ''' Returns up to numBytes bytes from the front, fewer if the array is shorter; callers
        ''' check for 4 to detect truncated input.
        ''' </summary>
        Private Function GetLeadingBytes(msg As Byte(), Optional numBytes As Integer = 4) As Byte()
            Dim returnBytes() As Byte = New Byte() {}
            For cpt = 0 To numBytes - 1
                If cpt < msg.Length Then returnBytes = returnBytes.Concat({msg(cpt)}).ToArray
            Next

            Return returnBytes
        End Function

#End Region

    End Class

End Namespace
