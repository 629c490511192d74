' Base for tags, holding a name, a background colour string and a fixed Guid Id. From these it
' derives text colour, border colour and icon visibility for display. Colour strings are validated
' with WPF's BrushConverter before being stored. A change to Name or Color sets IsDirty and raises
' PropertyChanged, and a Color change also notifies every property derived from it. All the
' derived values come from GetTextColor, which chooses dark or light text from the colour's
' weighted RGB luminance.
Imports Zenletix.SpikemarkWPF.ViewModels
Imports System.ComponentModel
Imports Zenletix.SpikemarkCore
Imports ZENLETIX.Logging
Imports System.Windows
Imports System.Windows.Media

Public Class TagBase
    Inherits PersistableViewModel

#Region "Constants"
    Public Const DEFAULT_COLOR As String = "#FF8C00FF"
    Private Const LIGHT_TEXT_COLOR As String = "#FFFFFF"
    Private Const DARK_TEXT_COLOR As String = "#000000"
    Private Const LIGHT_BORDER_COLOR As String = "#999999"
    Private Const DARK_BORDER_COLOR As String = "#000000"
    ''' <summary>
    ''' Compared against a luminance on the 0–255 scale; only values strictly above it get dark
    ''' text.
    ''' </summary>
    Private Const LUMINANCE_THRESHOLD As Integer = 175
#End Region


#Region " Members "
    Protected _name As String
    Private _color As String
    Private _textColor As String
    ''' <summary>
    ''' A new Guid is made per instance and never changes; Tag equality relies on it.
    ''' </summary>
    Public ReadOnly Id As Guid
#End Region

#Region "Constructors"

    Public Sub New(Optional name As String = "My Tag", Optional colour As String = DEFAULT_COLOR)
        ' Name and Color go through their setters, so construction runs colour validation and
        ' marks the tag dirty.
        Me.Name = name
        Me.Color = colour

        Me.Id = Guid.NewGuid
    End Sub

#End Region

#Region " Properties "

    Public Property Name As String
        Get
            Return _name
        End Get
        Set(value As String)
            If value = _name Then Return
            _name = value
            IsDirty = True
            NotifyPropertyChanged(NameOf(Name))
        End Set
    End Property

    Public Property Color As String
        Get
            Return _color
        End Get
        Set(value As String)
            If value = _color Then Return
            Try
                ' The conversion only validates the string, and its result is discarded. An
                ' invalid string is logged, and the old colour stays unchanged with no
                ' notifications raised.
                Dim converter As New BrushConverter()
                Dim tmp As SolidColorBrush = converter.ConvertFromString(value)
            Catch ex As Exception
                ActivityLog.LogError(Me, String.Format("Invalid color string {0}", value))
                Return
            End Try
            _color = value
            IsDirty = True
            NotifyPropertyChanged(NameOf(Color))
            ' TextColor, BorderColor and both icon visibilities are computed from Color, so they
            ' must be re-notified whenever it changes.
            NotifyPropertyChanged(NameOf(TextColor))
            NotifyPropertyChanged(NameOf(BorderColor))
            NotifyPropertyChanged(NameOf(ShowWhiteIcon))
            NotifyPropertyChanged(NameOf(ShowBlackIcon))
        End Set
    End Property

    Public ReadOnly Property TextColor As String
        Get
            Return GetTextColor(Color)
        End Get
    End Property

    ''' <summary> Gets a value indicating whether to show a white icon if tags selected. </summary>
    Public ReadOnly Property ShowWhiteIcon As Visibility
        Get
            If GetTextColor(Color) = LIGHT_TEXT_COLOR Then
                Return Visibility.Visible
            End If

            Return Visibility.Collapsed
        End Get
    End Property

    ''' <summary> Gets a value indicating whether to show a black icon if tags selected. </summary>
    Public ReadOnly Property ShowBlackIcon As Visibility
        Get
            If GetTextColor(Color) = DARK_TEXT_COLOR Then
                Return Visibility.Visible
            End If

            Return Visibility.Collapsed
        End Get
    End Property

    Public ReadOnly Property BorderColor As String
        Get
            ' As the background color is very dark, the border must be lighter.
            If GetTextColor(Color) = LIGHT_TEXT_COLOR Then Return LIGHT_BORDER_COLOR

            Return DARK_BORDER_COLOR
        End Get
    End Property

    ''' <summary>
    ''' Takes the last six characters as RRGGBB, so an alpha byte in "#AARRGGBB" is ignored. For
    ''' DEFAULT_COLOR "#FF8C00FF" this gives R=140, G=0, B=255, and 0.299*140 + 0.114*255 ≈ 70.9,
    ''' which is at most 175, so the text is light, the border light and the white icon visible.
    ''' </summary>
    Public Function GetTextColor(bgColor As String) As String
        ' sanity checks
        If Not bgColor.StartsWith("#") Or Not (bgColor.Length <= 9 And bgColor.Length >= 7) Then Return DARK_TEXT_COLOR

        Dim readyColor As String
        If bgColor.StartsWith("#") Then
            readyColor = bgColor.Substring(bgColor.Length - 6, 6)
        Else
            readyColor = bgColor
        End If

        ' Each pair of characters is parsed as a hexadecimal byte from 0 to 255.
        Dim R = Integer.Parse(readyColor.Substring(0, 2), Globalization.NumberStyles.HexNumber)
        Dim G = Integer.Parse(readyColor.Substring(2, 2), Globalization.NumberStyles.HexNumber)
        Dim B = Integer.Parse(readyColor.Substring(4, 2), Globalization.NumberStyles.HexNumber)

        ' this is most likely hacky
        Dim luminance As Double = (0.299 * R + 0.587 * G + 0.114 * B)

        ' Luminance exactly at 175 still gives light text.
        Return If(luminance > LUMINANCE_THRESHOLD, DARK_TEXT_COLOR, LIGHT_TEXT_COLOR)
    End Function

#End Region

    Public Overrides Function ToString() As String
        ' Produces, for example, "#FF8C00FF, My Tag tag" for a default tag.
        Return String.Format("{0}, {1} tag", Color, Name)
    End Function

End Class
