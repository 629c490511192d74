' Wraps a copied motor with a display name and a thumbnail image for the machine library, and
' raises change notifications through its base class when Name or Thumbnail gets a new value. A
' thumbnail stays unset until it is assigned. Until then, reads fall back to one image that is
' loaded once from an embedded JPEG and shared by every item.
Imports System.IO
Imports System.Reflection

Namespace MachineLibrary
Public Class MachineLibraryItem
    Inherits BaseComponent

    Public Const THUMBNAIL_WIDTH As Integer = 100
    Public Const THUMBNAIL_HEIGHT As Integer = 100

    Private _motor As Motor
    Private _name As String = "New Machine"
    Private _thumbnail() As Byte = Nothing

    Private Shared _defaultThumbnail() As Byte

    Public Shared ReadOnly Property DefaultThumbnail() As Byte()
        Get
            ' The resource is read only on the first request, and later calls return the cached
            ' array.
            If _defaultThumbnail Is Nothing Then
                Dim thumbStream = Assembly.GetExecutingAssembly.GetManifestResourceStream("Zenletix.SpikemarkCore.stagehand.jpg")
                Dim thumbMemoryStream = New MemoryStream()
                thumbStream.CopyTo(thumbMemoryStream)
                _defaultThumbnail = thumbMemoryStream.ToArray()

                thumbStream.Close()
                thumbMemoryStream.Close()
            End If

            Return _defaultThumbnail
        End Get
    End Property

    Public Sub New(motorToCopy As Motor)
        ' A new Motor receives the copied settings, so the item does not hold the caller's motor
        ' object.
        _motor = New Motor()
        _motor.CopyFrom(motorToCopy, False)
        Name = motorToCopy.Name
    End Sub

    Public ReadOnly Property Motor() As Motor
        Get
            Return _motor
        End Get
    End Property


    Public Property Name() As String
        Get
            Return _name
        End Get
        Set(value As String)
            If _name <> value Then
                _name = value
                NotifyPropertyChanged("Name")
            End If
        End Set
    End Property

    Public Property Thumbnail() As Byte()
        Get
            If _thumbnail Is Nothing Then
                Return DefaultThumbnail
            End If
            Return _thumbnail
        End Get
        Set(value As Byte())
            ' This compares references, so assigning the same array does nothing, while an equal
            ' but different array still raises a notification. Setting Nothing clears the stored
            ' image without a notification, and the getter then returns DefaultThumbnail.
            If _thumbnail IsNot value Then
                If value Is Nothing Then
                    _thumbnail = Nothing
                Else
                    _thumbnail = value
                    NotifyPropertyChanged("Thumbnail")
                End If
            End If
        End Set
    End Property
End Class
End Namespace
