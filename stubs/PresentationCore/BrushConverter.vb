' Stands in, at run time only, for System.Windows.Media.BrushConverter of WPF's PresentationCore,
' which Mono does not have. Nothing compiles against this assembly.
Imports System.ComponentModel
Imports System.Globalization

Namespace System.Windows.Media
    ''' <summary>
    ''' Turns a colour string into a SolidColorBrush as WPF does: "#RGB", "#ARGB", "#RRGGBB",
    ''' "#AARRGGBB" or a named colour (any case). Any other string throws a FormatException.
    ''' </summary>
    Public NotInheritable Class BrushConverter
        Inherits TypeConverter

        ''' <summary>
        ''' WPF's named colours, as ARGB.
        ''' </summary>
        Private Shared ReadOnly _knownColors As New Dictionary(Of String, UInteger)(StringComparer.OrdinalIgnoreCase) From {
            {"Transparent", &H00FFFFFFUI},
            {"AliceBlue", &HFFF0F8FFUI},
            {"AntiqueWhite", &HFFFAEBD7UI},
            {"Aqua", &HFF00FFFFUI},
            {"Aquamarine", &HFF7FFFD4UI},
            {"Azure", &HFFF0FFFFUI},
            {"Beige", &HFFF5F5DCUI},
            {"Bisque", &HFFFFE4C4UI},
            {"Black", &HFF000000UI},
            {"BlanchedAlmond", &HFFFFEBCDUI},
            {"Blue", &HFF0000FFUI},
            {"BlueViolet", &HFF8A2BE2UI},
            {"Brown", &HFFA52A2AUI},
            {"BurlyWood", &HFFDEB887UI},
            {"CadetBlue", &HFF5F9EA0UI},
            {"Chartreuse", &HFF7FFF00UI},
            {"Chocolate", &HFFD2691EUI},
            {"Coral", &HFFFF7F50UI},
            {"CornflowerBlue", &HFF6495EDUI},
            {"Cornsilk", &HFFFFF8DCUI},
            {"Crimson", &HFFDC143CUI},
            {"Cyan", &HFF00FFFFUI},
            {"DarkBlue", &HFF00008BUI},
            {"DarkCyan", &HFF008B8BUI},
            {"DarkGoldenrod", &HFFB8860BUI},
            {"DarkGray", &HFFA9A9A9UI},
            {"DarkGreen", &HFF006400UI},
            {"DarkKhaki", &HFFBDB76BUI},
            {"DarkMagenta", &HFF8B008BUI},
            {"DarkOliveGreen", &HFF556B2FUI},
            {"DarkOrange", &HFFFF8C00UI},
            {"DarkOrchid", &HFF9932CCUI},
            {"DarkRed", &HFF8B0000UI},
            {"DarkSalmon", &HFFE9967AUI},
            {"DarkSeaGreen", &HFF8FBC8BUI},
            {"DarkSlateBlue", &HFF483D8BUI},
            {"DarkSlateGray", &HFF2F4F4FUI},
            {"DarkTurquoise", &HFF00CED1UI},
            {"DarkViolet", &HFF9400D3UI},
            {"DeepPink", &HFFFF1493UI},
            {"DeepSkyBlue", &HFF00BFFFUI},
            {"DimGray", &HFF696969UI},
            {"DodgerBlue", &HFF1E90FFUI},
            {"Firebrick", &HFFB22222UI},
            {"FloralWhite", &HFFFFFAF0UI},
            {"ForestGreen", &HFF228B22UI},
            {"Fuchsia", &HFFFF00FFUI},
            {"Gainsboro", &HFFDCDCDCUI},
            {"GhostWhite", &HFFF8F8FFUI},
            {"Gold", &HFFFFD700UI},
            {"Goldenrod", &HFFDAA520UI},
            {"Gray", &HFF808080UI},
            {"Green", &HFF008000UI},
            {"GreenYellow", &HFFADFF2FUI},
            {"Honeydew", &HFFF0FFF0UI},
            {"HotPink", &HFFFF69B4UI},
            {"IndianRed", &HFFCD5C5CUI},
            {"Indigo", &HFF4B0082UI},
            {"Ivory", &HFFFFFFF0UI},
            {"Khaki", &HFFF0E68CUI},
            {"Lavender", &HFFE6E6FAUI},
            {"LavenderBlush", &HFFFFF0F5UI},
            {"LawnGreen", &HFF7CFC00UI},
            {"LemonChiffon", &HFFFFFACDUI},
            {"LightBlue", &HFFADD8E6UI},
            {"LightCoral", &HFFF08080UI},
            {"LightCyan", &HFFE0FFFFUI},
            {"LightGoldenrodYellow", &HFFFAFAD2UI},
            {"LightGray", &HFFD3D3D3UI},
            {"LightGreen", &HFF90EE90UI},
            {"LightPink", &HFFFFB6C1UI},
            {"LightSalmon", &HFFFFA07AUI},
            {"LightSeaGreen", &HFF20B2AAUI},
            {"LightSkyBlue", &HFF87CEFAUI},
            {"LightSlateGray", &HFF778899UI},
            {"LightSteelBlue", &HFFB0C4DEUI},
            {"LightYellow", &HFFFFFFE0UI},
            {"Lime", &HFF00FF00UI},
            {"LimeGreen", &HFF32CD32UI},
            {"Linen", &HFFFAF0E6UI},
            {"Magenta", &HFFFF00FFUI},
            {"Maroon", &HFF800000UI},
            {"MediumAquamarine", &HFF66CDAAUI},
            {"MediumBlue", &HFF0000CDUI},
            {"MediumOrchid", &HFFBA55D3UI},
            {"MediumPurple", &HFF9370DBUI},
            {"MediumSeaGreen", &HFF3CB371UI},
            {"MediumSlateBlue", &HFF7B68EEUI},
            {"MediumSpringGreen", &HFF00FA9AUI},
            {"MediumTurquoise", &HFF48D1CCUI},
            {"MediumVioletRed", &HFFC71585UI},
            {"MidnightBlue", &HFF191970UI},
            {"MintCream", &HFFF5FFFAUI},
            {"MistyRose", &HFFFFE4E1UI},
            {"Moccasin", &HFFFFE4B5UI},
            {"NavajoWhite", &HFFFFDEADUI},
            {"Navy", &HFF000080UI},
            {"OldLace", &HFFFDF5E6UI},
            {"Olive", &HFF808000UI},
            {"OliveDrab", &HFF6B8E23UI},
            {"Orange", &HFFFFA500UI},
            {"OrangeRed", &HFFFF4500UI},
            {"Orchid", &HFFDA70D6UI},
            {"PaleGoldenrod", &HFFEEE8AAUI},
            {"PaleGreen", &HFF98FB98UI},
            {"PaleTurquoise", &HFFAFEEEEUI},
            {"PaleVioletRed", &HFFDB7093UI},
            {"PapayaWhip", &HFFFFEFD5UI},
            {"PeachPuff", &HFFFFDAB9UI},
            {"Peru", &HFFCD853FUI},
            {"Pink", &HFFFFC0CBUI},
            {"Plum", &HFFDDA0DDUI},
            {"PowderBlue", &HFFB0E0E6UI},
            {"Purple", &HFF800080UI},
            {"Red", &HFFFF0000UI},
            {"RosyBrown", &HFFBC8F8FUI},
            {"RoyalBlue", &HFF4169E1UI},
            {"SaddleBrown", &HFF8B4513UI},
            {"Salmon", &HFFFA8072UI},
            {"SandyBrown", &HFFF4A460UI},
            {"SeaGreen", &HFF2E8B57UI},
            {"SeaShell", &HFFFFF5EEUI},
            {"Sienna", &HFFA0522DUI},
            {"Silver", &HFFC0C0C0UI},
            {"SkyBlue", &HFF87CEEBUI},
            {"SlateBlue", &HFF6A5ACDUI},
            {"SlateGray", &HFF708090UI},
            {"Snow", &HFFFFFAFAUI},
            {"SpringGreen", &HFF00FF7FUI},
            {"SteelBlue", &HFF4682B4UI},
            {"Tan", &HFFD2B48CUI},
            {"Teal", &HFF008080UI},
            {"Thistle", &HFFD8BFD8UI},
            {"Tomato", &HFFFF6347UI},
            {"Turquoise", &HFF40E0D0UI},
            {"Violet", &HFFEE82EEUI},
            {"Wheat", &HFFF5DEB3UI},
            {"White", &HFFFFFFFFUI},
            {"WhiteSmoke", &HFFF5F5F5UI},
            {"Yellow", &HFFFFFF00UI},
            {"YellowGreen", &HFF9ACD32UI}
        }

        ''' <summary>
        ''' TypeConverter.ConvertFromString comes here. A value that is not a string is refused by
        ''' the base class (NotSupportedException), as in WPF.
        ''' </summary>
        Public Overrides Function ConvertFrom(context As ITypeDescriptorContext, culture As CultureInfo, value As Object) As Object
            Dim text = TryCast(value, String)
            If text Is Nothing Then
                Return MyBase.ConvertFrom(context, culture, value)
            End If
            Return New SolidColorBrush(ParseColor(text.Trim()))
        End Function

        Private Shared Function ParseColor(text As String) As UInteger
            Dim argb As UInteger
            If text.StartsWith("#") Then
                Dim digits = text.Substring(1)
                If UInteger.TryParse(digits, NumberStyles.AllowHexSpecifier, CultureInfo.InvariantCulture, argb) Then
                    Select Case digits.Length
                        Case 3
                            Return &HFF000000UI Or Nibbles(argb >> 8) << 16 Or Nibbles(argb >> 4) << 8 Or Nibbles(argb)
                        Case 4
                            Return Nibbles(argb >> 12) << 24 Or Nibbles(argb >> 8) << 16 Or Nibbles(argb >> 4) << 8 Or Nibbles(argb)
                        Case 6
                            Return &HFF000000UI Or argb
                        Case 8
                            Return argb
                    End Select
                End If
            ElseIf _knownColors.TryGetValue(text, argb) Then
                Return argb
            End If
            ' A string that starts with "sc#" (scRGB values) also ends up here and throws a
            ' FormatException in this stub, whereas WPF's BrushConverter parses it into a
            ' SolidColorBrush.
            Throw New FormatException("Token is not valid.")
        End Function

        ''' <summary>
        ''' One hex digit (the low four bits) doubled into a byte: &amp;HA gives &amp;HAA.
        ''' </summary>
        Private Shared Function Nibbles(digit As UInteger) As UInteger
            Return (digit And &HFUI) * &H11UI
        End Function

    End Class
End Namespace
