' Edits a motor update action in a dialog. The constructor copies the target motor, value and
' property name from a MotorUpdateActionVM, and the bindable properties change only those copies.
' SaveChanges writes them to the backing MotorUpdateAction and logs what changed, while
' CancelChanges reloads them. Value bounds come from the ExposeToActionAttribute on the selected
' property, found through PropInfo and GetExposeAttribute. Each change of SelectedPropertyName
' therefore re-raises the bound and display notifications and re-clamps the value.
Imports Zenletix.SpikemarkCore
Imports Zenletix.SpikemarkCore.SpikemarkActions
Imports Zenletix.SpikemarkWPF.Commands.CueCommands
Imports Zenletix.SpikemarkWPF.ViewModels.Stagehands
Imports ZENLETIX.Logging

Namespace ViewModels.SpikemarkActions
    Public Class MotorUpdateActionEditorVM : Inherits BaseGoableEditorVM
        Public Sub New(ByVal actionVM As BaseGoableVM)
            MyBase.New(actionVM)
            ' The argument is expected to be a MotorUpdateActionVM, since assigning it to the
            ' typed backing field narrows it at run time.
            _BackingActionVM = actionVM
            ' Stored through the field because no property name is selected yet, so the setter
            ' would find no bounds and ignore the value; setting SelectedPropertyName next
            ' re-applies it through the setter, clamped to that property's bounds.
            _doubleValue = BackingActionVM.DoubleValue
            Me.Motor = BackingActionVM.Motor
            Me.SelectedPropertyName = BackingActionVM.SelectedPropertyName
        End Sub

        Public Overrides ReadOnly Property WindowTitle As String
            Get
                Return _WindowTitle
            End Get
        End Property
        Private _WindowTitle As String = "Update Motor Property Action Editor"

        ''' <summary>
        ''' Gets the Backing ActionVM this ViewModel acts upon
        ''' </summary>
        Public ReadOnly Property BackingActionVM As MotorUpdateActionVM

        ''' <summary>
        ''' Gets or sets the command that can be invoked to remove this action from the cue
        ''' </summary>
        Public Overrides Property DeleteCmd As System.Windows.Input.ICommand = New DeleteActionCommand

        Private _motor As MotorVM
        Public Property Motor As MotorVM
            Get
                Return _motor
            End Get
            Set(ByVal value As MotorVM)
                If _motor IsNot value Then
                    _motor = value
                    NotifyPropertyChanged("Motor")
                End If
            End Set
        End Property

        Private _doubleValue As Double = 100
        Public Property DoubleValue As Double
            Get
                Return _doubleValue
            End Get
            Set(value As Double)
                ' Assignments take effect only while the selected property exposes both double
                ' bounds; otherwise the value is left unchanged and no notification fires.
                ' Out-of-range input is clamped, so with bounds 0 to 50, setting 75 stores 50 and
                ' setting -3 stores 0.
                If MinDoubleValue IsNot Nothing AndAlso MaxDoubleValue IsNot Nothing Then
                    If value < MinDoubleValue Then value = MinDoubleValue
                    If value > MaxDoubleValue Then value = MaxDoubleValue
                    _doubleValue = value
                    NotifyPropertyChanged("DoubleValue")
                End If
            End Set
        End Property

        Private _selectedPropertyName As String
        Public Property SelectedPropertyName As String
            Get
                Return _selectedPropertyName
            End Get
            Set(value As String)
                ' Every property derived from the selected name is re-announced so bound controls
                ' re-read the bounds and the bounds text.
                If _selectedPropertyName <> value Then
                    _selectedPropertyName = value
                    NotifyPropertyChanged("SelectedPropertyName")
                    NotifyPropertyChanged("PropInfo")
                    NotifyPropertyChanged("MinDoubleValue")
                    NotifyPropertyChanged("MaxDoubleValue")
                    NotifyPropertyChanged("MinIntValue")
                    NotifyPropertyChanged("MaxIntValue")
                    NotifyPropertyChanged("BoundsText")
                    NotifyPropertyChanged("DisplayMaxDoubleValue")
                    NotifyPropertyChanged("DisplayMinDoubleValue")
                    'Bump doubleValue if necessary
                    Me.DoubleValue = _doubleValue
                End If
            End Set
        End Property

        ''' <summary>
        ''' Looks the property up by name in the backing action's ActionableList, giving Nothing
        ''' when there is no list or no name selected.
        ''' </summary>
        Public ReadOnly Property PropInfo As System.Reflection.PropertyInfo
            Get
                If Me.BackingActionVM.BackingMotorUpdateAction.ActionableList Is Nothing Then Return Nothing
                If Me.SelectedPropertyName Is Nothing Then Return Nothing
                Return Me.BackingActionVM.BackingMotorUpdateAction.ActionableList.GetPropertyInfo(Me.SelectedPropertyName)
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

        ''' <summary>
        ''' Each double bound is Nothing unless the attribute marks the property IsDouble; the
        ''' integer bounds below likewise need IsInt and are returned as Double?.
        ''' </summary>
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
        ''' When a double bound is missing, its display text is a single space, so the message shows
        ''' blanks in place of the numbers.
        ''' </summary>
        Public ReadOnly Property BoundsText As String
            Get
                Return String.Format("Value must be between {0} and {1}", DisplayMinDoubleValue, DisplayMaxDoubleValue)
            End Get
        End Property
        Public ReadOnly Property DisplayMaxDoubleValue As String
            Get
                If Not MaxDoubleValue.HasValue Then Return " "
                ' Formats with digit grouping and one decimal, so a bound of 12500 shows as
                ' 12,500.0 under a culture that groups with commas.
                Return Format(MaxDoubleValue, "###,###,###,##0.0")
            End Get
        End Property
        Public ReadOnly Property DisplayMinDoubleValue As String
            Get
                If Not MinDoubleValue.HasValue Then Return " "
                Return Format(MinDoubleValue, "###,###,###,##0.0")
            End Get
        End Property

        Public Property ActionTypeLabel As String = "Update Motor Property Action"
        ''' <summary>
        ''' Saves ViewModel changes to the underlying model.
        ''' </summary>
        Public Overrides Sub SaveChanges()
            ' Saving needs both a property name and a motor; otherwise nothing is written or
            ' logged.
            If Me.SelectedPropertyName IsNot Nothing AndAlso Me.Motor IsNot Nothing Then
                'LOG FIRST
                Dim oldMotor As MotorVM = Me.BackingActionVM.Motor
                Dim oldVal As Double = Me.BackingActionVM.DoubleValue
                Dim oldProp As String = Me.BackingActionVM.SelectedPropertyName

                'do save
                Me.BackingActionVM.BackingMotorUpdateAction.TargetMotor = Me.Motor.BackingMotor
                Me.BackingActionVM.BackingMotorUpdateAction.SetProperty(Me.SelectedPropertyName, Me.DoubleValue)

                'now log any changes
                If oldMotor IsNot Me.BackingActionVM.Motor Then
                    Dim oldName As String = If(oldMotor Is Nothing, "None", oldMotor.Name)
                    ActivityLog.LogTrace(Me.BackingActionVM, String.Format("Changed Motor from {0} to {1}", oldName, Me.BackingActionVM.Motor.Name))
                End If
                ' The value is compared with a 0.001 tolerance rather than by exact equality.
                If Doubles.AreNotEqual(oldVal, Me.BackingActionVM.DoubleValue, 0.001) Then
                    ActivityLog.LogTrace(Me.BackingActionVM, String.Format("Changed Value from {0} to {1}", oldVal, Me.BackingActionVM.DoubleValue))
                End If
                If oldProp <> Me.BackingActionVM.SelectedPropertyName Then
                    ActivityLog.LogTrace(Me.BackingActionVM, String.Format("Changed Property from {0} to {1}", oldProp, Me.BackingActionVM.SelectedPropertyName))
                End If
            End If
        End Sub

        Public Overrides Sub CancelChanges()
            ' Restores all three edited values from the backing VM, discarding unsaved edits.
            Me.Motor = BackingActionVM.Motor
            ' Set through the field, as in the constructor, so the limits of the property still
            ' selected here do not drop or clamp the saved value.
            _doubleValue = BackingActionVM.DoubleValue
            Me.SelectedPropertyName = BackingActionVM.SelectedPropertyName
            ' Raised explicitly because the field write bypasses the setter, and
            ' SelectedPropertyName only re-assigns the value when the name actually changes.
            NotifyPropertyChanged("DoubleValue")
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
