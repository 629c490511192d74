' Edits a playback update action in a dialog, with an integer value and a Playback model object as
' the target. The constructor copies the target playback, value and property name from a
' PlaybackUpdateActionVM, and the bindable properties change only these copies. SaveChanges writes
' them to the backing PlaybackUpdateAction and logs what changed, while CancelChanges reloads
' them. The integer bounds come from the ExposeToActionAttribute on the selected property. Each
' change of SelectedPropertyName therefore re-raises the bound and display notifications and
' re-clamps the value.
Imports Zenletix.SpikemarkCore
Imports Zenletix.SpikemarkCore.SpikemarkActions
Imports Zenletix.SpikemarkWPF.Commands.CueCommands
Imports ZENLETIX.Logging

Namespace ViewModels.SpikemarkActions
    Public Class PlaybackUpdateActionEditorVM : Inherits BaseGoableEditorVM
        Public Sub New(ByVal actionVM As BaseGoableVM)
            MyBase.New(actionVM)
            ' The argument is expected to be a PlaybackUpdateActionVM, since assigning it to the
            ' typed backing field narrows it at run time.
            _BackingActionVM = actionVM
            ' Stored through the field because no property name is selected yet, so the setter
            ' would find no bounds and ignore the value; setting SelectedPropertyName next
            ' re-applies it, clamped to that property's integer bounds.
            _intValue = BackingActionVM.IntValue
            Me.Playback = BackingActionVM.Playback
            Me.SelectedPropertyName = BackingActionVM.SelectedPropertyName
        End Sub
        ''' <summary>
        ''' Gets the Backing ActionVM this ViewModel acts upon
        ''' </summary>
        Public ReadOnly Property BackingActionVM As PlaybackUpdateActionVM
        ''' <summary>
        ''' Gets or sets the command that can be invoked to remove this action from the cue
        ''' </summary>
        Public Overrides Property DeleteCmd As System.Windows.Input.ICommand = New DeleteActionCommand()
        Public Overrides ReadOnly Property WindowTitle As String
            Get
                Return _WindowTitle
            End Get
        End Property
        Private _WindowTitle As String = "Update Playback Property Action Editor"


        Private _playback As Playback
        Public Property Playback As Playback
            Get
                Return _playback
            End Get
            Set(ByVal value As Playback)
                If _playback IsNot value Then
                    _playback = value
                    NotifyPropertyChanged("Playback")
                End If
            End Set
        End Property


        Private _intValue As Integer = 100
        Public Property IntValue As Integer
            Get
                Return _intValue
            End Get
            Set(value As Integer)
                ' Assignments take effect only while both integer bounds exist; otherwise the
                ' value is left unchanged and no notification fires. The Double? bounds are
                ' converted back to Integer when clamping, so with bounds 1 to 10, setting 15
                ' stores 10 and setting 0 stores 1.
                If MinIntValue IsNot Nothing AndAlso MaxIntValue IsNot Nothing Then
                    If value < MinIntValue Then value = MinIntValue
                    If value > MaxIntValue Then value = MaxIntValue
                    _intValue = value
                    NotifyPropertyChanged("IntValue")
                End If
            End Set
        End Property

        Private _selectedPropertyName As String
        Public Property SelectedPropertyName As String
            Get
                Return _selectedPropertyName
            End Get
            Set(value As String)
                ' Re-announces every dependent property, including the double bounds, although
                ' this editor clamps and displays only the integer ones.
                If _selectedPropertyName <> value Then
                    _selectedPropertyName = value
                    NotifyPropertyChanged("SelectedPropertyName")
                    NotifyPropertyChanged("PropInfo")
                    NotifyPropertyChanged("MinDoubleValue")
                    NotifyPropertyChanged("MaxDoubleValue")
                    NotifyPropertyChanged("MinIntValue")
                    NotifyPropertyChanged("MaxIntValue")
                    NotifyPropertyChanged("BoundsText")
                    NotifyPropertyChanged("DisplayMaxIntValue")
                    NotifyPropertyChanged("DisplayMinIntValue")
                    'Bump intValue if necessary
                    Me.IntValue = _intValue
                End If
            End Set
        End Property
        ''' <summary>
        ''' Looks the property up by name in the backing action's ActionableList, giving Nothing
        ''' when there is no list or no name selected.
        ''' </summary>
        Public ReadOnly Property PropInfo As System.Reflection.PropertyInfo
            Get
                If Me.BackingActionVM.BackingPlaybackUpdateAction.ActionableList Is Nothing Then Return Nothing
                If Me.SelectedPropertyName Is Nothing Then Return Nothing
                Return Me.BackingActionVM.BackingPlaybackUpdateAction.ActionableList.GetPropertyInfo(Me.SelectedPropertyName)
            End Get
        End Property
        ''' <summary>
        ''' Returns the first ExposeToActionAttribute on the resolved property, inherited ones
        ''' included, or Nothing when no property resolves or it carries none.
        ''' </summary>
        Private Function GetExposeAttribute() As ExposeToActionAttribute
            If PropInfo Is Nothing Then Return Nothing
            Dim attrs = PropInfo.GetCustomAttributes(GetType(ExposeToActionAttribute), True)
            If attrs Is Nothing Then Return Nothing
            If attrs.Length = 0 Then Return Nothing
            Return TryCast(attrs(0), ExposeToActionAttribute)
        End Function
        Public ReadOnly Property MinDoubleValue As Double?
            Get
                Dim attr As ExposeToActionAttribute = GetExposeAttribute()
                If attr Is Nothing Then Return Nothing
                If Not attr.IsDouble Then Return Nothing
                Return attr.MinDoubleValue
            End Get
        End Property
        Public ReadOnly Property MaxDoubleValue As Double?
            Get
                Dim attr As ExposeToActionAttribute = GetExposeAttribute()
                If attr Is Nothing Then Return Nothing
                If Not attr.IsDouble Then Return Nothing
                Return attr.MaxDoubleValue
            End Get
        End Property
        ''' <summary>
        ''' Integer bounds are Nothing unless the attribute marks the property IsInt and are
        ''' returned as Double?; the double bounds above likewise need IsDouble.
        ''' </summary>
        Public ReadOnly Property MinIntValue As Double?
            Get
                Dim attr As ExposeToActionAttribute = GetExposeAttribute()
                If attr Is Nothing Then Return Nothing
                If Not attr.IsInt Then Return Nothing
                Return attr.MinIntValue
            End Get
        End Property

        Public ReadOnly Property MaxIntValue As Double?
            Get
                Dim attr As ExposeToActionAttribute = GetExposeAttribute()
                If attr Is Nothing Then Return Nothing
                If Not attr.IsInt Then Return Nothing
                Return attr.MaxIntValue
            End Get
        End Property
        ''' <summary>
        ''' When an integer bound is missing, its display text is a single space, so the message
        ''' shows blanks in place of the numbers.
        ''' </summary>
        Public ReadOnly Property BoundsText As String
            Get
                Return String.Format("Value must be between {0} and {1}", DisplayMinIntValue, DisplayMaxIntValue)
            End Get
        End Property
        Public ReadOnly Property DisplayMaxIntValue As String
            Get
                If Not MaxIntValue.HasValue Then Return " "
                ' Integer bounds are still shown with one decimal, so a bound of 255 displays as
                ' 255.0.
                Return Format(MaxIntValue, "###,###,###,##0.0")
            End Get
        End Property
        Public ReadOnly Property DisplayMinIntValue As String
            Get
                If Not MinIntValue.HasValue Then Return " "
                Return Format(MinIntValue, "###,###,###,##0.0")
            End Get
        End Property

        Public Property ActionTypeLabel As String = "Update Playback Property Action"

        ''' <summary>
        ''' Saves ViewModel changes to the underlying model.
        ''' </summary>
        Public Overrides Sub SaveChanges()
            'If we have no property selected then do nothing
            If Me.SelectedPropertyName Is Nothing Then Exit Sub

            'We need a playback 
            If Me.Playback Is Nothing Then Exit Sub

            'LOG FIRST
            Dim oldProperty As String = Me.BackingActionVM.SelectedPropertyName
            ' These snapshots, together with oldProperty above, are taken before writing so they
            ' hold the pre-save values for the comparisons below.
            Dim oldPlayback As Playback = Me.BackingActionVM.Playback
            Dim oldIntValue As Integer = Me.BackingActionVM.IntValue

            'Now do save, possibly logging
            Me.BackingActionVM.BackingPlaybackUpdateAction.TargetPlayback = Me.Playback
            ' After this write, the log checks compare the snapshots with what BackingActionVM
            ' reports.
            Me.BackingActionVM.BackingPlaybackUpdateAction.SetProperty(Me.SelectedPropertyName, Me.IntValue)

            'LOG
            If oldProperty <> Me.BackingActionVM.SelectedPropertyName Then
                ActivityLog.LogTrace(Me.BackingActionVM, String.Format("Changed property from {0} to {1}", oldProperty, Me.BackingActionVM.SelectedPropertyName))
            End If

            If oldPlayback IsNot Me.BackingActionVM.Playback Then
                ' Typed Object so that either the text None or the playback's Number can be
                ' formatted.
                Dim oldPlaybackName As Object = If(oldPlayback Is Nothing, "None", oldPlayback.Number)
                ActivityLog.LogTrace(Me.BackingActionVM, String.Format("Changed playback from {0} to {1}", oldPlaybackName, Me.BackingActionVM.Playback.Number))
            End If

            ' Integer values are compared exactly.
            If oldIntValue <> Me.BackingActionVM.IntValue Then
                ActivityLog.LogTrace(Me.BackingActionVM, String.Format("Changed value from {0} to {1}", oldIntValue, Me.BackingActionVM.IntValue))
            End If
        End Sub

        Public Overrides Sub CancelChanges()
            ' Restores all three edited values from the backing VM, discarding unsaved edits.
            Me.Playback = BackingActionVM.Playback
            ' Set through the field, as in the constructor, so the limits of the property still
            ' selected here are not applied; setting SelectedPropertyName below then clamps it.
            _intValue = BackingActionVM.IntValue
            Me.SelectedPropertyName = BackingActionVM.SelectedPropertyName
            ' Raised explicitly because the field write bypasses the setter, and
            ' SelectedPropertyName only re-assigns the value when the name actually changes.
            NotifyPropertyChanged("IntValue")
        End Sub

        Public Overrides Sub Delete()
        End Sub

        Public Overrides Function GetEditorControl() As System.Windows.Controls.ContentControl
            Dim retControl As New Zenletix.SpikemarkWPF.Controls.CueList.SpikemarkActionEditorControl()
            ' The same editor VM serves as both the control's data context and the content of its
            ' parameter area.
            retControl.DataContext = Me
            retControl.EditableParametersControl.Content = Me
            Return retControl
        End Function

        Protected Overrides Sub HandleGoableStateChanged()
            ' DeleteCmd must stay a DeleteActionCommand or this cast throws.
            CType(DeleteCmd, DeleteActionCommand).MovementStateChanged()
        End Sub
    End Class
End Namespace
