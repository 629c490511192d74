Imports ColorPicker
Imports ColorPicker.Models
Imports Zenletix.SpikemarkCore
Imports Zenletix.SpikemarkWPF.Commands
Imports System.Windows
Imports System.Windows.Media
Imports System.Windows.Input
Imports Microsoft.Win32
Imports System.Globalization
Imports System.Runtime.CompilerServices

Namespace ViewModels
    ''' <summary>
    ''' Dialog view model holding the selected colour and fourteen custom swatches, which persist as
    ''' integers under HKEY_CURRENT_USER.
    ''' </summary>
    Public Class ColorPickerVM
        Inherits BaseViewModel

        ''' <summary>
        ''' As an Int32, -1 has all bytes 0xFF, which decodes to opaque white. It also marks an
        ''' unused slot.
        ''' </summary>
        Private Const WHITE_VALUE As Integer = -1

        ''' <summary>
        ''' The next custom slot to overwrite, 0 to 13. It wraps to 0 once it passes 13.
        ''' </summary>
        Private _lastCustomColorIndex As Integer = 0

        ''' <summary>
        ''' Built once in each constructor with Me passed in, so the command object works against
        ''' this instance; callers reach it only through the read-only SelectColorCommand property.
        ''' </summary>
        Private _SelectColorCommand As ICommand

        ''' <summary>
        ''' Like the other two command fields, this is assigned in both constructors and never
        ''' replaced afterwards, so a binding to the property keeps seeing the same command object.
        ''' </summary>
        Private _SaveColorPickerChangesCommand As ICommand

        ''' <summary>
        ''' Exposed through SaveCustomColorsCommand; the public SaveCustomColors method below is the
        ''' routine that stores SelectedColor into the next swatch and writes all swatches to the
        ''' registry.
        ''' </summary>
        Private _SaveCustomColorsCommand As ICommand

        ''' <summary>
        ''' Stays False unless SaveColorPickerChangesCommand sets it.
        ''' </summary>
        Private _shouldUpdate As Boolean = False

        ''' <summary>
        ''' Both constructors overwrite this through the SelectedColor setter before they return, so
        ''' the Colors.Blue default is only seen while the field initializers run.
        ''' </summary>
        Private _selectedColor As Color = Colors.Blue

        ''' <summary>
        ''' ColorState comes from the imported ColorPicker library; this class only stores the value
        ''' and raises a notification, and no other member here reads it.
        ''' </summary>
        Private _colorState1 As ColorState

        Private _colorState2 As ColorState

        ''' <summary>
        ''' Swatch fields 1 to 14 map to slot indices 0 to 13, both in SaveCustomColors and in the
        ''' registry value names, so CustomColorN is stored under COLOR_PREFIX followed by N-1.
        ''' </summary>
        Private _customColor1 As SolidColorBrush

        Private _customColor2 As SolidColorBrush

        Private _customColor3 As SolidColorBrush

        Private _customColor4 As SolidColorBrush

        Private _customColor5 As SolidColorBrush

        Private _customColor6 As SolidColorBrush

        Private _customColor7 As SolidColorBrush

        Private _customColor8 As SolidColorBrush

        Private _customColor9 As SolidColorBrush

        Private _customColor10 As SolidColorBrush

        Private _customColor11 As SolidColorBrush

        Private _customColor12 As SolidColorBrush

        Private _customColor13 As SolidColorBrush

        Private _customColor14 As SolidColorBrush

        ''' <summary>
        ''' Both constructors run the same steps in the same order: set the colour, build the three
        ''' commands, then load the swatches, so stored swatches are in place once construction
        ''' returns.
        ''' </summary>
        Public Sub New(selectedColor As String)
            MyBase.New(False)
            ' The string must parse to a solid colour, e.g. "#FF0000FF" or "Blue"; otherwise the
            ' cast or the parse fails.
            Dim selectedBrush As SolidColorBrush = DirectCast((New BrushConverter()).ConvertFromString(selectedColor), SolidColorBrush)
            ' Assigned through the property rather than the field, so the SelectedColor and
            ' ColorString notifications are raised here as well.
            Me.SelectedColor = selectedBrush.Color
            Me._SelectColorCommand = New SelectColorCommand(Me)
            Me._SaveColorPickerChangesCommand = New SaveColorPickerChangesCommand(Me)
            Me._SaveCustomColorsCommand = New SaveCustomColorsCommand(Me)
            ' If the registry key is absent, every CustomColorN stays Nothing.
            Me.GetCustomColors()
        End Sub

        ''' <summary>
        ''' Overload for callers that already hold a Color, so the BrushConverter parse and its
        ''' failure cases are skipped entirely.
        ''' </summary>
        Public Sub New(selectedColor As Color)
            MyBase.New(False)
            Me.SelectedColor = selectedColor
            Me._SelectColorCommand = New SelectColorCommand(Me)
            Me._SaveColorPickerChangesCommand = New SaveColorPickerChangesCommand(Me)
            Me._SaveCustomColorsCommand = New SaveCustomColorsCommand(Me)
            ' Loading last also sets _lastCustomColorIndex from what was stored, so the first
            ' SaveCustomColors call continues after the last used slot rather than at slot 0.
            Me.GetCustomColors()
        End Sub

        ''' <summary>
        ''' The three command properties have no setters, so bindings can't swap the command objects
        ''' built in the constructors.
        ''' </summary>
        Public ReadOnly Property SelectColorCommand As ICommand
            Get
                Return Me._SelectColorCommand
            End Get
        End Property

        Public ReadOnly Property SaveColorPickerChangesCommand As ICommand
            Get
                Return Me._SaveColorPickerChangesCommand
            End Get
        End Property

        Public ReadOnly Property SaveCustomColorsCommand As ICommand
            Get
                Return Me._SaveCustomColorsCommand
            End Get
        End Property

        Public Property ShouldUpdate As Boolean
            Get
                Return Me._shouldUpdate
            End Get
            Set(value As Boolean)
                ' This raises a notification even when the value is unchanged.
                Me._shouldUpdate = value
                Me.NotifyPropertyChanged("ShouldUpdate")
            End Set
        End Property

        ''' <summary>
        ''' The setter has no equality check, so assigning the current colour still re-notifies both
        ''' properties. A ColorString edit of "Blue" therefore notifies ColorString even when
        ''' nothing changed, and its getter then returns "#FF0000FF".
        ''' </summary>
        Public Property SelectedColor As Color
            Get
                Return Me._selectedColor
            End Get
            Set(value As Color)
                Me._selectedColor = value
                Me.NotifyPropertyChanged("SelectedColor")
                ' ColorString is derived from SelectedColor and must be re-notified with it.
                Me.NotifyPropertyChanged("ColorString")
            End Set
        End Property

        ''' <summary>
        ''' Text form of SelectedColor: the getter formats through ColorToARGB, and the setter
        ''' parses through BrushConverter and then writes back through SelectedColor.
        ''' </summary>
        Public Property ColorString As String
            Get
                ' Colors.Blue gives "#FF0000FF".
                Return Me.ColorToARGB(Me._selectedColor, True)
            End Get
            Set(value As String)
                ' Text BrushConverter can't parse is ignored and SelectedColor keeps its last
                ' valid value, so half-typed input doesn't raise.
                Try
                    ' Accepts what BrushConverter parses, e.g. "Red" or "#80FF0000", the latter
                    ' giving red at alpha 0x80; SelectedColor then changes, and both notifications
                    ' follow from its setter.
                    Dim newColor As SolidColorBrush = DirectCast((New BrushConverter()).ConvertFromString(value), SolidColorBrush)
                    ' Guards against a Nothing result; text the converter can't parse ends in the
                    ' Catch below instead.
                    If newColor IsNot Nothing Then
                        Me.SelectedColor = newColor.Color
                    End If
                Catch ex As Exception
                End Try
            End Set
        End Property

        ''' <summary>
        ''' ColorState1 and ColorState2 store whatever is assigned and notify on every set, even
        ''' when the same value is written again.
        ''' </summary>
        Public Property ColorState1 As ColorState
            Get
                Return Me._colorState1
            End Get
            Set(value As ColorState)
                Me._colorState1 = value
                Me.NotifyPropertyChanged("ColorState1")
            End Set
        End Property

        Public Property ColorState2 As ColorState
            Get
                Return Me._colorState2
            End Get
            Set(value As ColorState)
                Me._colorState2 = value
                Me.NotifyPropertyChanged("ColorState2")
            End Set
        End Property

        ''' <summary>
        ''' Each CustomColorN setter stores the brush and notifies without comparing, so
        ''' SaveCustomColors and GetCustomColors always raise a notification for every swatch they
        ''' assign.
        ''' </summary>
        Public Property CustomColor1 As SolidColorBrush
            Get
                Return Me._customColor1
            End Get
            Set(value As SolidColorBrush)
                Me._customColor1 = value
                Me.NotifyPropertyChanged("CustomColor1")
            End Set
        End Property

        Public Property CustomColor2 As SolidColorBrush
            Get
                Return Me._customColor2
            End Get
            Set(value As SolidColorBrush)
                Me._customColor2 = value
                Me.NotifyPropertyChanged("CustomColor2")
            End Set
        End Property

        Public Property CustomColor3 As SolidColorBrush
            Get
                Return Me._customColor3
            End Get
            Set(value As SolidColorBrush)
                Me._customColor3 = value
                Me.NotifyPropertyChanged("CustomColor3")
            End Set
        End Property

        Public Property CustomColor4 As SolidColorBrush
            Get
                Return Me._customColor4
            End Get
            Set(value As SolidColorBrush)
                Me._customColor4 = value
                Me.NotifyPropertyChanged("CustomColor4")
            End Set
        End Property

        Public Property CustomColor5 As SolidColorBrush
            Get
                Return Me._customColor5
            End Get
            Set(value As SolidColorBrush)
                Me._customColor5 = value
                Me.NotifyPropertyChanged("CustomColor5")
            End Set
        End Property

        Public Property CustomColor6 As SolidColorBrush
            Get
                Return Me._customColor6
            End Get
            Set(value As SolidColorBrush)
                Me._customColor6 = value
                Me.NotifyPropertyChanged("CustomColor6")
            End Set
        End Property

        Public Property CustomColor7 As SolidColorBrush
            Get
                Return Me._customColor7
            End Get
            Set(value As SolidColorBrush)
                Me._customColor7 = value
                Me.NotifyPropertyChanged("CustomColor7")
            End Set
        End Property

        Public Property CustomColor8 As SolidColorBrush
            Get
                Return Me._customColor8
            End Get
            Set(value As SolidColorBrush)
                Me._customColor8 = value
                Me.NotifyPropertyChanged("CustomColor8")
            End Set
        End Property

        Public Property CustomColor9 As SolidColorBrush
            Get
                Return Me._customColor9
            End Get
            Set(value As SolidColorBrush)
                Me._customColor9 = value
                Me.NotifyPropertyChanged("CustomColor9")
            End Set
        End Property

        Public Property CustomColor10 As SolidColorBrush
            Get
                Return Me._customColor10
            End Get
            Set(value As SolidColorBrush)
                Me._customColor10 = value
                Me.NotifyPropertyChanged("CustomColor10")
            End Set
        End Property

        Public Property CustomColor11 As SolidColorBrush
            Get
                Return Me._customColor11
            End Get
            Set(value As SolidColorBrush)
                Me._customColor11 = value
                Me.NotifyPropertyChanged("CustomColor11")
            End Set
        End Property

        Public Property CustomColor12 As SolidColorBrush
            Get
                Return Me._customColor12
            End Get
            Set(value As SolidColorBrush)
                Me._customColor12 = value
                Me.NotifyPropertyChanged("CustomColor12")
            End Set
        End Property

        Public Property CustomColor13 As SolidColorBrush
            Get
                Return Me._customColor13
            End Get
            Set(value As SolidColorBrush)
                Me._customColor13 = value
                Me.NotifyPropertyChanged("CustomColor13")
            End Set
        End Property

        Public Property CustomColor14 As SolidColorBrush
            Get
                Return Me._customColor14
            End Get
            Set(value As SolidColorBrush)
                Me._customColor14 = value
                Me.NotifyPropertyChanged("CustomColor14")
            End Set
        End Property

        ''' <summary>
        ''' Fills the swatches round-robin. At index 13 it writes CustomColor14 and moves to 14. The
        ''' next call wraps to 0 and overwrites CustomColor1.
        ''' </summary>
        Public Sub SaveCustomColors()
            ' The wrap is checked before the write, so an index that GetCustomColors left at 14,
            ' 15 or 16 still starts again at slot 0 here.
            If Me._lastCustomColorIndex > 13 Then
                Me._lastCustomColorIndex = 0
            End If
            ' Index n writes a new brush of SelectedColor into CustomColor(n+1). For example,
            ' index 5 writes CustomColor6 and leaves the index at 6.
            If Me._lastCustomColorIndex = 0 Then
                Me.CustomColor1 = New SolidColorBrush(Me.SelectedColor)
            ElseIf Me._lastCustomColorIndex = 1 Then
                Me.CustomColor2 = New SolidColorBrush(Me.SelectedColor)
            ElseIf Me._lastCustomColorIndex = 2 Then
                Me.CustomColor3 = New SolidColorBrush(Me.SelectedColor)
            ElseIf Me._lastCustomColorIndex = 3 Then
                Me.CustomColor4 = New SolidColorBrush(Me.SelectedColor)
            ElseIf Me._lastCustomColorIndex = 4 Then
                Me.CustomColor5 = New SolidColorBrush(Me.SelectedColor)
            ElseIf Me._lastCustomColorIndex = 5 Then
                Me.CustomColor6 = New SolidColorBrush(Me.SelectedColor)
            ElseIf Me._lastCustomColorIndex = 6 Then
                Me.CustomColor7 = New SolidColorBrush(Me.SelectedColor)
            ElseIf Me._lastCustomColorIndex = 7 Then
                Me.CustomColor8 = New SolidColorBrush(Me.SelectedColor)
            ElseIf Me._lastCustomColorIndex = 8 Then
                Me.CustomColor9 = New SolidColorBrush(Me.SelectedColor)
            ElseIf Me._lastCustomColorIndex = 9 Then
                Me.CustomColor10 = New SolidColorBrush(Me.SelectedColor)
            ElseIf Me._lastCustomColorIndex = 10 Then
                Me.CustomColor11 = New SolidColorBrush(Me.SelectedColor)
            ElseIf Me._lastCustomColorIndex = 11 Then
                Me.CustomColor12 = New SolidColorBrush(Me.SelectedColor)
            ElseIf Me._lastCustomColorIndex = 12 Then
                Me.CustomColor13 = New SolidColorBrush(Me.SelectedColor)
            ElseIf Me._lastCustomColorIndex = 13 Then
                Me.CustomColor14 = New SolidColorBrush(Me.SelectedColor)
            End If
            ' Incremented after the write, so once this method returns the field names the slot
            ' the next save fills.
            Me._lastCustomColorIndex += 1
            ' All fourteen swatches are rewritten on every save, not just the changed one.
            Me.SetCustomColors()
        End Sub

        ''' <summary>
        ''' Reads from the same key and the same value names that SetCustomColors writes, so
        ''' swatches saved by one ColorPickerVM appear in any later one.
        ''' </summary>
        Private Sub GetCustomColors()
            ' Opened read-only; when the key is missing, _lastCustomColorIndex also stays at 0, so
            ' saving starts at CustomColor1.
            Dim res As RegistryKey = Registry.CurrentUser.OpenSubKey(Zenletix.SpikemarkCore.Authorization.REGISTRY_PATH, False)
            If res IsNot Nothing Then
                Dim brushes As List(Of Brush) = New List(Of Brush)()
                ' Sixteen values are read, but only brushes 0 to 13 are assigned.
                ' _lastCustomColorIndex ends one past the highest non-white slot. Any index above
                ' 13 wraps to 0 in SaveCustomColors.
                For i As Integer = 0 To 15
                    ' Value names are COLOR_PREFIX followed by the decimal index; CStr turns a
                    ' stored DWORD into decimal text such as "-16776961".
                    Dim value As String = CStr(res.GetValue(String.Format("{0}{1}", Zenletix.SpikemarkCore.Authorization.COLOR_PREFIX, i), Nothing))
                    If value Is Nothing Then
                        ' A missing value is treated as white, i.e. an unused slot.
                        value = CStr(WHITE_VALUE)
                    End If
                    ' A swatch saved as opaque white is also stored as -1, so it reads back as
                    ' unused.
                    If CDbl(value) <> WHITE_VALUE Then
                        ' Later used slots overwrite earlier ones. For example, colours stored
                        ' only in slots 0 and 4, with the rest white, leave the index at 5, so the
                        ' next save fills CustomColor6 and the gap in slots 1 to 3 stays white.
                        Me._lastCustomColorIndex = i + 1
                    End If
                    ' On little-endian machines bytes(3) is the high byte, i.e. alpha. For
                    ' example, 0xFF0000FF gives bytes FF,00,00,FF, so A=FF, R=00, G=00, B=FF,
                    ' which is blue.
                    Dim bytes As Byte() = BitConverter.GetBytes(CInt(value))
                    ' CInt parses the decimal text, negatives included. The value -16776961 that
                    ' ColorToInt makes for blue splits back into A=FF, R=00, G=00, B=FF.
                    Dim colorFromInt As Color = Color.FromArgb(bytes(3), bytes(2), bytes(1), bytes(0))
                    ' A zero alpha is forced opaque. For example, 16711680 (0x00FF0000) shows as
                    ' opaque red.
                    If colorFromInt.A = 0 Then
                        ' Color is a structure and colorFromInt is a local, so raising A here
                        ' affects only the brush built next.
                        colorFromInt.A = CByte(255)
                    End If
                    Dim solidColorBrush As SolidColorBrush = New SolidColorBrush(colorFromInt)
                    ' Brushes are added in read order, so brushes(i) always holds the colour from
                    ' registry index i.
                    brushes.Add(DirectCast(solidColorBrush, Brush))
                Next i
                ' Each swatch is set through its property, so bound swatches refresh one
                ' notification at a time.
                Me.CustomColor1 = DirectCast(brushes(0), SolidColorBrush)
                Me.CustomColor2 = DirectCast(brushes(1), SolidColorBrush)
                Me.CustomColor3 = DirectCast(brushes(2), SolidColorBrush)
                Me.CustomColor4 = DirectCast(brushes(3), SolidColorBrush)
                Me.CustomColor5 = DirectCast(brushes(4), SolidColorBrush)
                Me.CustomColor6 = DirectCast(brushes(5), SolidColorBrush)
                Me.CustomColor7 = DirectCast(brushes(6), SolidColorBrush)
                Me.CustomColor8 = DirectCast(brushes(7), SolidColorBrush)
                Me.CustomColor9 = DirectCast(brushes(8), SolidColorBrush)
                Me.CustomColor10 = DirectCast(brushes(9), SolidColorBrush)
                Me.CustomColor11 = DirectCast(brushes(10), SolidColorBrush)
                Me.CustomColor12 = DirectCast(brushes(11), SolidColorBrush)
                Me.CustomColor13 = DirectCast(brushes(12), SolidColorBrush)
                Me.CustomColor14 = DirectCast(brushes(13), SolidColorBrush)
                ' Only reached when the key exists.
                res.Close()
            End If
        End Sub

        ''' <summary>
        ''' The inverse of GetCustomColors: ColorToInt packs each swatch as 0xAARRGGBB, so #FF00FF00
        ''' is stored as -16711936 and reads back as opaque green.
        ''' </summary>
        Private Sub SetCustomColors()
            ' Opened writable. The key is created first when it doesn't exist yet.
            Dim registryKey As RegistryKey = Registry.CurrentUser.OpenSubKey(Zenletix.SpikemarkCore.Authorization.REGISTRY_PATH, True)
            If registryKey Is Nothing Then
                ' The key returned by CreateSubKey is closed at once and the path reopened, so
                ' both branches continue with a writable key from OpenSubKey.
                Registry.CurrentUser.CreateSubKey(Zenletix.SpikemarkCore.Authorization.REGISTRY_PATH).Close()
                registryKey = Registry.CurrentUser.OpenSubKey(Zenletix.SpikemarkCore.Authorization.REGISTRY_PATH, True)
            End If
            ' SetValue with an Integer stores a DWORD. GetCustomColors reads it back via CStr as a
            ' decimal string.
            registryKey.SetValue($"{Zenletix.SpikemarkCore.Authorization.COLOR_PREFIX}0", Me.ColorToInt(Me.CustomColor1.Color))
            ' Each registry index is one less than the swatch number, which matches brushes(i) in
            ' GetCustomColors.
            registryKey.SetValue($"{Zenletix.SpikemarkCore.Authorization.COLOR_PREFIX}1", Me.ColorToInt(Me.CustomColor2.Color))
            registryKey.SetValue($"{Zenletix.SpikemarkCore.Authorization.COLOR_PREFIX}2", Me.ColorToInt(Me.CustomColor3.Color))
            registryKey.SetValue($"{Zenletix.SpikemarkCore.Authorization.COLOR_PREFIX}3", Me.ColorToInt(Me.CustomColor4.Color))
            registryKey.SetValue($"{Zenletix.SpikemarkCore.Authorization.COLOR_PREFIX}4", Me.ColorToInt(Me.CustomColor5.Color))
            registryKey.SetValue($"{Zenletix.SpikemarkCore.Authorization.COLOR_PREFIX}5", Me.ColorToInt(Me.CustomColor6.Color))
            registryKey.SetValue($"{Zenletix.SpikemarkCore.Authorization.COLOR_PREFIX}6", Me.ColorToInt(Me.CustomColor7.Color))
            registryKey.SetValue($"{Zenletix.SpikemarkCore.Authorization.COLOR_PREFIX}7", Me.ColorToInt(Me.CustomColor8.Color))
            registryKey.SetValue($"{Zenletix.SpikemarkCore.Authorization.COLOR_PREFIX}8", Me.ColorToInt(Me.CustomColor9.Color))
            registryKey.SetValue($"{Zenletix.SpikemarkCore.Authorization.COLOR_PREFIX}9", Me.ColorToInt(Me.CustomColor10.Color))
            registryKey.SetValue($"{Zenletix.SpikemarkCore.Authorization.COLOR_PREFIX}10", Me.ColorToInt(Me.CustomColor11.Color))
            registryKey.SetValue($"{Zenletix.SpikemarkCore.Authorization.COLOR_PREFIX}11", Me.ColorToInt(Me.CustomColor12.Color))
            registryKey.SetValue($"{Zenletix.SpikemarkCore.Authorization.COLOR_PREFIX}12", Me.ColorToInt(Me.CustomColor13.Color))
            registryKey.SetValue($"{Zenletix.SpikemarkCore.Authorization.COLOR_PREFIX}13", Me.ColorToInt(Me.CustomColor14.Color))
            ' Close releases the handle opened above; this method keeps no key open between saves.
            registryKey.Close()
        End Sub

        ''' <summary>
        ''' The order is alpha first, then red, green and blue, each as two upper-case hex digits;
        ''' addHash False exists for ColorToInt, since Integer.Parse with HexNumber rejects a
        ''' leading "#".
        ''' </summary>
        Private Function ColorToARGB(color As Color, Optional addHash As Boolean = True) As String
            ' Order is AARRGGBB. For example, A=255, R=0, G=0, B=255 gives "#FF0000FF".
            Return If(addHash, "#", "") & String.Format("{0:X2}{1:X2}{2:X2}{3:X2}", CInt(color.A), CInt(color.R), CInt(color.G), CInt(color.B))
        End Function

        ''' <summary>
        ''' Packs a colour into a signed Int32 laid out as 0xAARRGGBB by formatting it to hex and
        ''' then parsing that text back.
        ''' </summary>
        Private Function ColorToInt(color As Color) As Integer
            ' Always eight digits, because X2 pads each channel. For example, A=0, R=255, G=0, B=0
            ' gives "00FF0000", which is 16711680.
            Dim hexString As String = Me.ColorToARGB(color, False)
            ' Eight hex digits with the high bit set parse as negative. For example, "FF0000FF"
            ' gives -16776961 and "FFFFFFFF" gives -1.
            Return Integer.Parse(hexString, NumberStyles.HexNumber)
        End Function
    End Class
End Namespace
