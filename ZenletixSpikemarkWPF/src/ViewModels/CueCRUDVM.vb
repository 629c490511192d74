' Backs a cue create, edit or duplicate dialog: the constructor copies the cue's number,
' description, notes and color into local fields, the bindable properties change only those
' copies, and UpdateCue writes them all back to the cue at once, so nothing reaches the cue until
' UpdateCue is called. IsEditing and IsDuplicating choose the dialog mode and drive the
' visibility, title and height properties; they raise no change notifications, so they must be set
' before the view reads those properties. The same view model also reads and writes the color
' picker's sixteen custom colors under a current-user registry key.
Imports System.Windows
Imports Zenletix.SpikemarkCore
Imports Zenletix.SpikemarkWPF.Commands

Namespace ViewModels


    Public Class CueCRUDVM
        Inherits BaseViewModel

        ''' <summary>
        ''' White as an RGB integer (0xFFFFFF), used for any custom color slot that has no stored
        ''' value.
        ''' </summary>
        Private Const WHITE_VALUE As Integer = 16777215
        Private _backingCue As Cue
        ''' <summary>
        ''' Held as Object and converted back to Double by the CueNumber getter; it starts as the
        ''' cue's own number, stored without the duplicate check.
        ''' </summary>
        Private _cueNumber As Object
        Private _otherCueNumber As Double = 0.0
        Private _description As String
        Private _notes As String
        Private _cueColor As String
        Private _rampChanged As Boolean
        Private _decelRampChanged As Boolean
        Private _totalTimeChanged As Boolean
        Public Property IsEditing() As Boolean = False
        Public Property IsDuplicating() As Boolean = False

        Public Sub New(backingCue As Cue)
            MyBase.New(False)

            _backingCue = backingCue
            _cueNumber = _backingCue.CueNumber
            Description = _backingCue.Description
            Notes = _backingCue.Notes
            CueColor = _backingCue.Color
            _rampChanged = False
            _totalTimeChanged = False

        End Sub
        Public Property CueNumber As Double
            Set(value As Double)
                ' Numbers within 0.001 count as equal, so setting 2.0005 on a cue numbered 2 is
                ' ignored and raises no notification; only a real change reaches IsValidCueNumber,
                ' whose rejection surfaces as an exception to the caller or binding.
                If Not Doubles.AreEqual(_cueNumber, value, 0.001) Then
                    'See if this CueNumber is already being used
                    If Not _backingCue.IsValidCueNumber(value) Then
                        Throw New InvalidOperationException("Duplicate cue ID not allowed")
                    End If
                    _cueNumber = value
                    NotifyPropertyChanged("CueNumber")
                End If
            End Set
            Get
                Return _cueNumber
            End Get

        End Property

        Public Property OtherCueNumber As Double
            Set(value As Double)
                ' Uses the same 0.001 tolerance as CueNumber but has no uniqueness check; the
                ' value appears in the duplicating window title.
                If Not Doubles.AreEqual(_otherCueNumber, value, 0.001) Then
                    _otherCueNumber = value
                    NotifyPropertyChanged("OtherCueNumber")
                End If
            End Set
            Get
                Return _otherCueNumber
            End Get
        End Property

        Public Property Description As String
            Get
                Return _description
            End Get
            Set(value As String)
                ' VB string comparison treats Nothing and an empty string as equal, so replacing
                ' one with the other stores nothing and raises no notification.
                If value <> _description Then
                    _description = value
                    NotifyPropertyChanged("Description")
                End If
            End Set
        End Property
        Public Property Notes As String
            Get
                Return _notes
            End Get
            Set(value As String)
                If value <> _notes Then
                    _notes = value
                    NotifyPropertyChanged("Notes")
                End If
            End Set
        End Property
        Public Property CueColor As String
            Get
                Return _cueColor
            End Get
            Set(value As String)
                If value <> _cueColor Then
                    _cueColor = value
                    NotifyPropertyChanged("CueColor")
                End If
            End Set
        End Property

        Public ReadOnly Property EditingVisibility As Visibility
            Get
                If IsEditing
                    Return Visibility.Visible
                Else
                    Return Visibility.Hidden
                End If
            End Get
        End Property

        ''' <summary>
        ''' Visible only when editing a cue that has a previous cue; new cues, duplicates and the
        ''' first cue in the list all hide it.
        ''' </summary>
        Public ReadOnly Property EditingAndFirstVisibility As Visibility
            Get
                ' The And does not short-circuit, so PreviousCue is read even when IsEditing is
                ' false.
                If IsEditing And _backingCue.PreviousCue Is Nothing
                    Return Visibility.Hidden
                ElseIf IsDuplicating
                    Return Visibility.Hidden
                ElseIf Not IsEditing And Not IsDuplicating
                    Return Visibility.Hidden
                Else
                    Return Visibility.Visible
                End If
            End Get
        End Property

        ''' <summary>
        ''' Collapsed rather than Hidden, so the element takes no layout space when the cue is not
        ''' the first.
        ''' </summary>
        Public ReadOnly Property IsFirstCueVisibility As Visibility
            Get
                If _backingCue.PreviousCue Is Nothing
                    Return Visibility.Visible
                Else
                    Return Visibility.Collapsed
                End If
            End Get
        End Property

        ''' <summary>
        ''' Editing wins if both flags are set; the duplicating title shows OtherCueNumber, so
        ''' duplicating with OtherCueNumber 5 gives "Duplicating Cue #5".
        ''' </summary>
        Public ReadOnly Property WindowTitle As String
            Get
                If IsEditing
                    Return $"Edit Cue #{CueNumber}"
                ElseIf IsDuplicating
                    Return $"Duplicating Cue #{OtherCueNumber}"
                Else
                    Return $"New Cue"
                End If
            End Get
        End Property

        ''' <summary>
        ''' Follows IsEditing only, so duplicate and new dialogs share the shorter height.
        ''' </summary>
        Public ReadOnly Property WindowHeight() As Integer
            Get
                If IsEditing
                    Return 290
                Else
                    Return 200
                End If
            End Get
        End Property

        ''' <summary>
        ''' Writes every field back even if unchanged; the number was already checked by the
        ''' CueNumber setter and is not checked again here.
        ''' </summary>
        Public Sub UpdateCue()
            _backingCue.Description = Me.Description
            _backingCue.Color = Me.CueColor
            _backingCue.CueNumber = Me.CueNumber
            _backingCue.Notes = Me.Notes
        End Sub

        ''' <summary>
        ''' Removes the backing cue from the shared Show.Instance cue list; the copied fields in
        ''' this view model are left as they are.
        ''' </summary>
        Public Sub DeleteCue()
            Show.Instance.Cues.Remove(_backingCue)
        End Sub


        ''' <summary>
        ''' Returns Nothing when the registry key does not exist yet, so callers have to handle a
        ''' missing array; otherwise the result has sixteen entries, one per slot from 0 to 15.
        ''' </summary>
        Public Function GetCustomColors() As Integer()
            Dim windowsKey As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(Zenletix.SpikemarkCore.Authorization.REGISTRY_PATH, False)

            If windowsKey Is Nothing Then
                Return Nothing
            End If

            Dim retVals As New Generic.List(Of Integer)

            For i As Integer = 0 To 15 Step 1    ' Max number of custom colors in the WindowsForms color picker is 16.
                ' Each value comes back as Object and passes through a String before CInt, so a
                ' stored value that does not parse as an integer makes CInt throw; a missing slot
                ' becomes white.
                Dim thisColor As String = windowsKey.GetValue($"{Zenletix.SpikemarkCore.Authorization.COLOR_PREFIX}{i}", Nothing)
                If thisColor Is Nothing Then
                    thisColor = WHITE_VALUE
                End If
                retVals.Add(CInt(thisColor))
            Next
            windowsKey.Close()
            Return retVals.ToArray()
        End Function

        ''' <summary>
        ''' customColors needs at least sixteen elements, or the loop throws
        ''' IndexOutOfRangeException after the earlier slots have already been written.
        ''' </summary>
        Public Sub SetCustomColors(customColors As Integer())
            Dim windowsKey As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(Zenletix.SpikemarkCore.Authorization.REGISTRY_PATH, True)
            'make registry keys if they are not present
            If windowsKey Is Nothing Then
                ' The key returned by CreateSubKey is closed at once. The key is then reopened with
                ' write access.
                Microsoft.Win32.Registry.CurrentUser.CreateSubKey(Zenletix.SpikemarkCore.Authorization.REGISTRY_PATH).Close()
                windowsKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(Zenletix.SpikemarkCore.Authorization.REGISTRY_PATH, True)
            End If

            For index As Integer = 0 To 15 Step 1
                ' Integer values are written as REG_DWORD entries, named by the prefix plus the
                ' slot index that GetCustomColors reads back.
                windowsKey.SetValue($"{Zenletix.SpikemarkCore.Authorization.COLOR_PREFIX}{index}", customColors(index))
            Next
            windowsKey.Close()
        End Sub
    End Class

End Namespace
