Imports System.Security.Cryptography
Imports System.Text
Imports Zenletix.SpikemarkCore

''' <summary>
''' Class to hold, encode, decode and validate a serial number
''' </summary>
Public Class SerialNumber
    Inherits BaseComponent

    Private _userName As String
    Public Property UserName() As String
        Get
            Return _userName
        End Get
        Set(ByVal value As String)
            If value <> _userName Then
                _userName = value
                NotifyPropertyChanged("UserName")
                NotifyPropertyChanged("IsValid")
            End If
        End Set
    End Property

    Private _password As String
    Public Property Password() As String
        Get
            Return _password
        End Get
        Set(ByVal value As String)
            If value <> _password Then
                _password = value
                NotifyPropertyChanged("Password")
                NotifyPropertyChanged("IsValid")
            End If
        End Set
    End Property

    Public ReadOnly Property GeneratedPassword() As String
        Get
            Return FormatStringAsSerial(GetMd5Hash(UserName.ToUpper()))
        End Get
    End Property

    Public ReadOnly Property IsValid() As [Boolean]
        Get
            Return ValidatePassword(UserName, Password)
        End Get
    End Property

    Public Function FormatStringAsSerial(ByVal stringToFormat As String) As String
        Dim sb = New StringBuilder(stringToFormat)
        sb.Length = 14
        sb(4) = "-"c
        sb(9) = "-"c
        Return sb.ToString()
    End Function

    Private Function GetMd5Hash(ByVal input As String) As String

        ' Create a new instance of the MD5CryptoServiceProvider object.
        Dim md5Hasher = New MD5CryptoServiceProvider()

        ' Convert the input string to a byte array and compute the hash.
        Dim data As Byte() = md5Hasher.ComputeHash(System.Text.Encoding.[Default].GetBytes(input))

        ' Create a new Stringbuilder to collect the bytes
        ' and create a string.
        Dim sBuilder As New StringBuilder()

        ' Loop through each byte of the hashed data 
        ' and format each one as a hexadecimal string.
        Dim i As Int32
        For i = 0 To data.Length - 1
            sBuilder.Append(data(i).ToString("X2"))

        Next

        ' Return the hexadecimal string.
        Return sBuilder.ToString()

    End Function

    Public Function ValidatePassword(ByVal input As String, ByVal password As String) As [Boolean]
        ' Hash the input.
        Dim hashOfInput As String = FormatStringAsSerial(GetMd5Hash(input.ToUpper()))

        ' Create a StringComparer an compare the hashes.
        Dim comparer As StringComparer = StringComparer.OrdinalIgnoreCase

        If 0 = comparer.Compare(hashOfInput, password) Then
            Return True
        Else
            Return False
        End If
    End Function


End Class
