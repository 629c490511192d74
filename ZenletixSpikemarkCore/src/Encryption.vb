Imports System.IO
Imports System.Runtime.CompilerServices
Imports System.Security.Cryptography
Imports System.Reflection
Imports System.Text
Imports System.Text.Json
Imports Newtonsoft.Json

Public Module Encryption
    ''' <summary>
    ''' Encrypts the input text using SHA-384. Note that this is one way only! If you forget the original text, there is no way of getting it back.
    ''' </summary>
    ''' <param name="plainText">Text to encrypt.</param>
    ''' <returns>An encrypted form of the text.</returns>
    Public Function Encrypt(plainText As String) As String
        Dim encoder As UTF8Encoding = New UTF8Encoding()
        Dim sha384Hasher As SHA384 = SHA384.Create()
        Dim hashedDataBytes As Byte() = sha384Hasher.ComputeHash(encoder.GetBytes(plainText))
        Return Convert.ToBase64String(hashedDataBytes)
    End Function

    ''' <summary>
    ''' An overload of Encrypt() which includes a "salt" value, which is inserted at the front of the plaintext phrase.
    ''' </summary>
    ''' <returns>An encrypted form of the plaintext and salt text.</returns>
    Public Function Encrypt(plainText As String, salt As String) As String
        Return Encrypt(salt + plainText)
    End Function

End Module
