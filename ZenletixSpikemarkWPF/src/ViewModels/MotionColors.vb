' Supplies shared brushes for each playback state (not editing, disarmed, armed, active, finished,
' aborted, partially armed), plus text, hover and selection. Most state brushes are read through a
' property. When a WPF Application is running, that property looks up a resource key once with
' FindResource and keeps the result in a private shared field. Without a running Application, it
' returns the matching hard-coded Default brush instead. Several properties skip the lookup and
' always return their Default brush. The Default fields are built in the type's shared
' initializer, before any property is read, so every caller shares the same brush objects.
Imports System.Windows
Imports System.Windows.Media

Namespace ViewModels
    Public Class MotionColors

        ''' <summary>
        ''' Hard-coded fallbacks, parsed with ColorConverter from #RRGGBB strings that give fully
        ''' opaque colors; the properties return these whenever Application.Current is Nothing.
        ''' Being shared and unfrozen, a change made through any reference shows everywhere that
        ''' brush is used.
        ''' </summary>
        Public Shared ReadOnly DefaultNotEditingBackgroundBrush As SolidColorBrush = New SolidColorBrush(CType(ColorConverter.ConvertFromString("#373434"), Color))
        Public Shared ReadOnly DefaultDisarmedBackgroundBrush As SolidColorBrush = New SolidColorBrush(CType(ColorConverter.ConvertFromString("#373434"), Color))
        ''' <summary>
        ''' Eight hex digits are read as #AARRGGBB, so the alpha byte 0x81 is 129 of 255, about 51
        ''' percent opaque, unlike the six-digit strings around it.
        ''' </summary>
        Public Shared ReadOnly DefaultArmedBackgroundBrush As SolidColorBrush = New SolidColorBrush(CType(ColorConverter.ConvertFromString("#81830000"), Color))
        Public Shared ReadOnly DefaultActiveBackgroundBrush As SolidColorBrush = New SolidColorBrush(CType(ColorConverter.ConvertFromString("#2C7C2C"), Color))
        ''' <summary>
        ''' Returned directly by ActiveLightBackgroundBrush; no resource key is ever consulted for
        ''' this color.
        ''' </summary>
        Public Shared ReadOnly DefautlActiveLightBackgroundBrush As SolidColorBrush = New SolidColorBrush(Colors.LightGreen)
        Public Shared ReadOnly DefaultFinishedBackgroundBrush As SolidColorBrush = New SolidColorBrush(CType(ColorConverter.ConvertFromString("#EAD534"), Color))
        Public Shared ReadOnly DefaultAbortedBackgroundBrush As SolidColorBrush = New SolidColorBrush(CType(ColorConverter.ConvertFromString("#FF0000"), Color))
        ''' <summary>
        ''' Same color string as the aborted fallback but a separate brush object, so changing one
        ''' leaves the other alone.
        ''' </summary>
        Public Shared ReadOnly DefaultPartiallyArmedBackgroundBrush As SolidColorBrush = New SolidColorBrush(CType(ColorConverter.ConvertFromString("#FF0000"), Color))
        ''' <summary>
        ''' Unknown and Sleep fallbacks have no resource lookup behind them; their properties always
        ''' return these.
        ''' </summary>
        Public Shared ReadOnly DefaultUnknownBackgroundBrush As SolidColorBrush = New SolidColorBrush(Colors.Gray)
        Public Shared ReadOnly DefaultSleepBackgroundBrush As SolidColorBrush = New SolidColorBrush(Colors.Black)

        ''' <summary>
        ''' Foreground fallbacks pair with the background fallbacks above by state; there is no
        ''' light-active, unknown or sleep foreground.
        ''' </summary>
        Public Shared ReadOnly DefaultNotEditingForegroundBrush As SolidColorBrush = New SolidColorBrush(CType(ColorConverter.ConvertFromString("#e8e8e8"), Color))
        Public Shared ReadOnly DefaultDisarmedForegroundBrush As SolidColorBrush = New SolidColorBrush(CType(ColorConverter.ConvertFromString("#e8e8e8"), Color))
        Public Shared ReadOnly DefaultArmedForegroundBrush As SolidColorBrush = New SolidColorBrush(Colors.White)
        Public Shared ReadOnly DefaultActiveForegroundBrush As SolidColorBrush = New SolidColorBrush(Colors.White)
        Public Shared ReadOnly DefaultFinishedForegroundBrush As SolidColorBrush = New SolidColorBrush(Colors.White)
        Public Shared ReadOnly DefaultAbortedForegroundBrush As SolidColorBrush = New SolidColorBrush(Colors.Black)
        Public Shared ReadOnly DefaultPartiallyArmedForegroundBrush As SolidColorBrush = New SolidColorBrush(Colors.White)

        ''' <summary>
        ''' The sequence-step brushes, like the stagehand border brush below, are reachable only
        ''' through these public fields; no property in this class wraps them or checks resources
        ''' for them.
        ''' </summary>
        Public Shared ReadOnly DefaultSequenceStepBackgroundBrush As SolidColorBrush = New SolidColorBrush(CType(ColorConverter.ConvertFromString("#BF5300"), Color))
        Public Shared ReadOnly DefaultSequenceStepLegendBrush As SolidColorBrush = New SolidColorBrush(CType(ColorConverter.ConvertFromString("#FF9646"), Color))
        Public Shared ReadOnly DefaultSequenceStepForegroundBrush As SolidColorBrush = New SolidColorBrush(Colors.White)

        Public Shared ReadOnly DefaultHoverBrush As SolidColorBrush = New SolidColorBrush(CType(ColorConverter.ConvertFromString("#357EC7"), Color))
        Public Shared ReadOnly DefaultSelectedBrush As SolidColorBrush = New SolidColorBrush(Colors.Orange)
        Public Shared ReadOnly DefaultStagehandBorderBrush As SolidColorBrush = New SolidColorBrush(Colors.Gray)

        ''' <summary>
        ''' Lazily filled caches, one per resource-backed property. Each stays Nothing until its
        ''' property is read while an Application exists, and after that it is never reassigned, so
        ''' later changes to the resource dictionary are not picked up.
        ''' </summary>
        Private Shared _notEditingBackgroundBrush As SolidColorBrush
        Private Shared _disarmedBackgroundBrush As SolidColorBrush
        Private Shared _armedBackgroundBrush As SolidColorBrush
        Private Shared _activeBackgroundBrush As SolidColorBrush
        Private Shared _finishedBackgroundBrush As SolidColorBrush
        Private Shared _abortedBackgroundBrush As SolidColorBrush
        Private Shared _partiallyArmedBackgroundBrush As SolidColorBrush

        Private Shared _notEditingForegroundBrush As SolidColorBrush
        Private Shared _disarmedForegroundBrush As SolidColorBrush
        Private Shared _armedForegroundBrush As SolidColorBrush
        ''' <summary>
        ''' Holds the result for ActiveForegroundBrush, although its name does not follow that
        ''' property's name.
        ''' </summary>
        Private Shared _goingForegroundBrush As SolidColorBrush
        Private Shared _finishedForegroundBrush As SolidColorBrush
        Private Shared _abortedForegroundBrush As SolidColorBrush
        Private Shared _partiallyArmedForegroundBrush As SolidColorBrush

        Private Shared _hoverBrush As SolidColorBrush
        Private Shared _selectedBrush As SolidColorBrush

        ''' <summary>
        ''' Pattern shared by the resource-backed properties: with an Application, the first read
        ''' calls FindResource and stores the result, and later reads return the stored brush;
        ''' without one, the Default fallback is returned and the cache is left untouched.
        ''' FindResource throws when the key is missing, and the implicit conversion from Object
        ''' throws unless the resource is a SolidColorBrush, so each key must resolve to one.
        ''' </summary>
        Public Shared ReadOnly Property NotEditingBackgroundBrush As SolidColorBrush
            Get
                If (System.Windows.Application.Current IsNot Nothing) Then
                    If _notEditingBackgroundBrush Is Nothing Then
                        _notEditingBackgroundBrush = Application.Current.FindResource("NotEditingBackgroundBrush")
                    End If
                    Return _notEditingBackgroundBrush
                Else
                    Return DefaultNotEditingBackgroundBrush
                End If
            End Get
        End Property

        ''' <summary>
        ''' Looks up the IsIdle key rather than a key named after the property; keys and property
        ''' names differ for most states, so match on the string when editing the resource
        ''' dictionary.
        ''' </summary>
        Public Shared ReadOnly Property DisarmedBackgroundBrush As SolidColorBrush
            Get
                If (System.Windows.Application.Current IsNot Nothing) Then
                    If _disarmedBackgroundBrush Is Nothing Then
                        _disarmedBackgroundBrush = Application.Current.FindResource("IsIdleBackgroundBrush")
                    End If
                    Return _disarmedBackgroundBrush
                Else
                    Return DefaultDisarmedBackgroundBrush
                End If
            End Get
        End Property

        ''' <summary>
        ''' Example: with an Application, the first read finds IsLoadedBackgroundBrush and caches
        ''' it, and a second read skips FindResource and returns that same object. With no
        ''' Application, the half-transparent fallback is returned.
        ''' </summary>
        Public Shared ReadOnly Property ArmedBackgroundBrush As SolidColorBrush
            Get
                If (System.Windows.Application.Current IsNot Nothing) Then
                    If _armedBackgroundBrush Is Nothing Then
                        _armedBackgroundBrush = Application.Current.FindResource("IsLoadedBackgroundBrush")
                    End If
                    Return _armedBackgroundBrush
                Else
                    Return DefaultArmedBackgroundBrush
                End If
            End Get
        End Property

        ''' <summary>
        ''' Reads the key IsRunningStartingBackgroundBrush, while the matching foreground reads
        ''' IsRunningForegroundBrush.
        ''' </summary>
        Public Shared ReadOnly Property ActiveBackgroundBrush As SolidColorBrush
            Get
                If (System.Windows.Application.Current IsNot Nothing) Then
                    If _activeBackgroundBrush Is Nothing Then
                        _activeBackgroundBrush = Application.Current.FindResource("IsRunningStartingBackgroundBrush")
                    End If
                    Return _activeBackgroundBrush
                Else
                    Return DefaultActiveBackgroundBrush
                End If
            End Get
        End Property

        ''' <summary>
        ''' Bypasses Application.Current entirely, so no application resource can change this color.
        ''' </summary>
        Public Shared ReadOnly Property ActiveLightBackgroundBrush As SolidColorBrush
            Get
                Return DefautlActiveLightBackgroundBrush
            End Get
        End Property

        Public Shared ReadOnly Property FinishedBackgroundBrush As SolidColorBrush
            Get
                If (System.Windows.Application.Current IsNot Nothing) Then
                    If _finishedBackgroundBrush Is Nothing Then
                        _finishedBackgroundBrush = Application.Current.FindResource("IsCompletedBackgroundBrush")
                    End If
                    Return _finishedBackgroundBrush
                Else
                    Return DefaultFinishedBackgroundBrush
                End If
            End Get
        End Property

        ''' <summary>
        ''' Same cached lookup, with a key that matches the property name.
        ''' </summary>
        Public Shared ReadOnly Property HoverBrush As SolidColorBrush
            Get
                If (System.Windows.Application.Current IsNot Nothing) Then
                    If _hoverBrush Is Nothing Then
                        _hoverBrush = Application.Current.FindResource("HoverBrush")
                    End If
                    Return _hoverBrush
                Else
                    Return DefaultHoverBrush
                End If
            End Get
        End Property

        ''' <summary>
        ''' Aborted maps to the IsFaulted keys, here and in AbortedForegroundBrush.
        ''' </summary>
        Public Shared ReadOnly Property AbortedBackgroundBrush As SolidColorBrush
            Get
                If (System.Windows.Application.Current IsNot Nothing) Then
                    If _abortedBackgroundBrush Is Nothing Then
                        _abortedBackgroundBrush = Application.Current.FindResource("IsFaultedBackgroundBrush")
                    End If
                    Return _abortedBackgroundBrush
                Else
                    Return DefaultAbortedBackgroundBrush
                End If
            End Get
        End Property

        ''' <summary>
        ''' Its fallback has the same color as the aborted fallback, so without an Application the
        ''' two states look alike.
        ''' </summary>
        Public Shared ReadOnly Property PartiallyArmedBackgroundBrush As SolidColorBrush
            Get
                If (System.Windows.Application.Current IsNot Nothing) Then
                    If _partiallyArmedBackgroundBrush Is Nothing Then
                        _partiallyArmedBackgroundBrush = Application.Current.FindResource("IsPartiallyLoadedStartingBackgroundBrush")
                    End If
                    Return _partiallyArmedBackgroundBrush
                Else
                    Return DefaultPartiallyArmedBackgroundBrush
                End If
            End Get
        End Property

        ''' <summary>
        ''' NotEditing and Disarmed foregrounds both read IsIdleForegroundBrush but cache in
        ''' separate fields, so each property makes its own first lookup of that key.
        ''' </summary>
        Public Shared ReadOnly Property NotEditingForegroundBrush As SolidColorBrush
            Get
                If (System.Windows.Application.Current IsNot Nothing) Then
                    If _notEditingForegroundBrush Is Nothing Then
                        _notEditingForegroundBrush = Application.Current.FindResource("IsIdleForegroundBrush")
                    End If
                    Return _notEditingForegroundBrush
                Else
                    Return DefaultNotEditingForegroundBrush
                End If
            End Get
        End Property

        Public Shared ReadOnly Property DisarmedForegroundBrush As SolidColorBrush
            Get
                If (System.Windows.Application.Current IsNot Nothing) Then
                    If _disarmedForegroundBrush Is Nothing Then
                        _disarmedForegroundBrush = Application.Current.FindResource("IsIdleForegroundBrush")
                    End If
                    Return _disarmedForegroundBrush
                Else
                    Return DefaultDisarmedForegroundBrush
                End If
            End Get
        End Property

        Public Shared ReadOnly Property ArmedForegroundBrush As SolidColorBrush
            Get
                If (System.Windows.Application.Current IsNot Nothing) Then
                    If _armedForegroundBrush Is Nothing Then
                        _armedForegroundBrush = Application.Current.FindResource("IsLoadedForegroundBrush")
                    End If
                    Return _armedForegroundBrush
                Else
                    Return DefaultArmedForegroundBrush
                End If
            End Get
        End Property

        ''' <summary>
        ''' Reads IsRunningForegroundBrush into _goingForegroundBrush, the one cache whose name does
        ''' not follow its property's name.
        ''' </summary>
        Public Shared ReadOnly Property ActiveForegroundBrush As SolidColorBrush
            Get
                If (System.Windows.Application.Current IsNot Nothing) Then
                    If _goingForegroundBrush Is Nothing Then
                        _goingForegroundBrush = Application.Current.FindResource("IsRunningForegroundBrush")
                    End If
                    Return _goingForegroundBrush
                Else
                    Return DefaultActiveForegroundBrush
                End If
            End Get
        End Property

        Public Shared ReadOnly Property FinishedForegroundBrush As SolidColorBrush
            Get
                If (System.Windows.Application.Current IsNot Nothing) Then
                    If _finishedForegroundBrush Is Nothing Then
                        _finishedForegroundBrush = Application.Current.FindResource("IsCompletedForegroundBrush")
                    End If
                    Return _finishedForegroundBrush
                Else
                    Return DefaultFinishedForegroundBrush
                End If
            End Get
        End Property

        Public Shared ReadOnly Property AbortedForegroundBrush As SolidColorBrush
            Get
                If (System.Windows.Application.Current IsNot Nothing) Then
                    If _abortedForegroundBrush Is Nothing Then
                        _abortedForegroundBrush = Application.Current.FindResource("IsFaultedForegroundBrush")
                    End If
                    Return _abortedForegroundBrush
                Else
                    Return DefaultAbortedForegroundBrush
                End If
            End Get
        End Property

        Public Shared ReadOnly Property PartiallyArmedForegroundBrush As SolidColorBrush
            Get
                If (System.Windows.Application.Current IsNot Nothing) Then
                    If _partiallyArmedForegroundBrush Is Nothing Then
                        _partiallyArmedForegroundBrush = Application.Current.FindResource("IsPartiallyLoadedForegroundBrush")
                    End If
                    Return _partiallyArmedForegroundBrush
                Else
                    Return DefaultPartiallyArmedForegroundBrush
                End If
            End Get
        End Property

        ''' <summary>
        ''' Unknown, Sleep and Selected return their Default brush in every case, with no resource
        ''' lookup and no cache.
        ''' </summary>
        Public Shared ReadOnly Property UnknownBackgroundBrush As SolidColorBrush
            Get
                Return DefaultUnknownBackgroundBrush
            End Get
        End Property

        Public Shared ReadOnly Property SleepBackgroundBrush As SolidColorBrush
            Get
                Return DefaultSleepBackgroundBrush
            End Get
        End Property

        Public Shared ReadOnly Property SelectedBrush As SolidColorBrush
            Get
                Return DefaultSelectedBrush
            End Get
        End Property

    End Class

End Namespace
