' Base for view models: it raises property-change notifications, relays notifications from other
' objects, and supplies a dispatcher even when no application object exists. It also exposes mouse
' and drag-and-drop commands that wrap overridable handlers. Views bind input events to these
' commands, and derived view models change the behavior by overriding OnDrop, OnDragEnter,
' OnDragLeave, OnMouseMove or OnMouseDown. A drag starts only after OnMouseDown has recorded the
' press position and OnMouseMove finds the left button held far enough from it. The data being
' dragged is the view model itself.
Imports Zenletix.SpikemarkWPF.Commands
Namespace ViewModels

    Public Class BaseViewModel
        Implements System.ComponentModel.INotifyPropertyChanged

#Region " - Constants / Objects - "

        ''' <summary>
        ''' The distance the pointer must travel from the press point, in the units GetPosition
        ''' reports, before a drag starts.
        ''' </summary>
        Private Const MINIMUM_DRAG_THRESHOLD As Double = 5

        Public Event PropertyChanged(sender As Object, e As System.ComponentModel.PropertyChangedEventArgs) Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged

        ''' <summary>
        ''' Because of CallerMemberName, a call from a property without an argument raises the
        ''' change under that property's name.
        ''' </summary>
        Protected Overridable Sub NotifyPropertyChanged(<System.Runtime.CompilerServices.CallerMemberName> Optional ByVal propertyName As String = "")
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propertyName))
        End Sub

        ''' <summary>
        ''' Re-raises another object's notification unchanged and keeps its original sender, so
        ''' listeners on this view model can receive a child's changes.
        ''' </summary>
        Protected Sub ReNotifyPropertyChanged(sender As Object, e As System.ComponentModel.PropertyChangedEventArgs)
            RaiseEvent PropertyChanged(sender, e)
        End Sub

        ''' <summary>
        ''' Dispatchers from classes that contain view models
        ''' do not have access to the Application object, so
        ''' we need to provide a reliable way to get a 
        ''' system Dispatcher in those cases, and this 
        ''' function handles that.
        ''' </summary>
        Public Shared Function GetADispatcher() As System.Windows.Threading.Dispatcher
            ' Without an application object, this falls back to the calling thread's dispatcher,
            ' which WPF creates for that thread if it has none yet.
            If My.Application Is Nothing Then
                Return System.Windows.Threading.Dispatcher.CurrentDispatcher
            End If

            Return My.Application.Dispatcher
        End Function

        ''' <summary> If the View Model allows read only access, this is set to indicate whether read only operations are allowed </summary>
        Protected ReadOnly _isReadOnly As Boolean

#End Region

        ''' <summary>
        ''' The read-only flag is fixed at construction, and derived types read it through the
        ''' protected field.
        ''' </summary>
        Public Sub New(Optional isReadOnly As Boolean = False)
            _isReadOnly = isReadOnly
        End Sub

#Region " - all Commands in this base model - "

#Region " -- define all the Commands used in this base model -- "

        Public Delegate Sub DragEventHandler(ByVal e As System.Windows.DragEventArgs)
        Public Delegate Sub MouseEventHandler(ByVal e As System.Windows.Input.MouseEventArgs)

#Region " --- Copy/Paste/Delete Commands --- "
        ''' <summary>
        ''' Adapts a mouse handler to ICommand. Execute uses DirectCast, so a parameter of another
        ''' type throws InvalidCastException, and CanExecute always returns True.
        ''' </summary>
        Private Class MouseDownCommand
            Inherits BaseCommand
            Private ReadOnly _handler As BaseViewModel.MouseEventHandler
            Public Sub New(ByVal handler As BaseViewModel.MouseEventHandler)
                Me._handler = handler
            End Sub
            Public Overrides Sub Execute(ByVal param As Object)
                Me._handler(DirectCast(param, System.Windows.Input.MouseEventArgs))
            End Sub
            Public Overrides Function CanExecute(ByVal parameter As Object) As Boolean
                Return True
            End Function
        End Class

        Public Overridable Property CopyCmd As System.Windows.Input.ICommand = New CopyCommand
        ''' <summary>
        ''' Paste and delete have no default command and stay Nothing unless a derived type assigns
        ''' them, unlike copy.
        ''' </summary>
        Public Overridable Property PasteCmd As System.Windows.Input.ICommand
        Public Overridable Property DeleteCmd As System.Windows.Input.ICommand
#End Region

#Region " --- DragDrop Commands --- "
        Private Class MouseMoveCommand
            Inherits BaseCommand
            Private ReadOnly _handler As BaseViewModel.MouseEventHandler
            Public Sub New(ByVal handler As BaseViewModel.MouseEventHandler)
                Me._handler = handler
            End Sub
            Public Overrides Sub Execute(ByVal param As Object)
                Me._handler(DirectCast(param, System.Windows.Input.MouseEventArgs))
            End Sub
            Public Overrides Function CanExecute(ByVal parameter As Object) As Boolean
                Return True
            End Function
        End Class

        Protected Class DragDropCommand
            Inherits BaseCommand
            Private ReadOnly _handler As BaseViewModel.DragEventHandler
            Public Sub New(ByVal handler As BaseViewModel.DragEventHandler)
                Me._handler = handler
            End Sub
            Public Overrides Sub Execute(ByVal param As Object)
                Me._handler(DirectCast(param, System.Windows.DragEventArgs))
            End Sub
            Public Overrides Function CanExecute(ByVal parameter As Object) As Boolean
                Return True
            End Function
        End Class

        Private _MouseDownPosition As System.Windows.Point
        ''' <summary>
        ''' These initializers bind through AddressOf Me to Overridable methods, so the commands
        ''' invoke a derived type's overrides.
        ''' </summary>
        Public Overridable Property DragEnterCmd As System.Windows.Input.ICommand = New DragDropCommand(AddressOf Me.OnDragEnter)
        Public Overridable Property DragLeaveCmd As System.Windows.Input.ICommand = New DragDropCommand(AddressOf Me.OnDragLeave)
        Public Overridable Property DropCmd As System.Windows.Input.ICommand = New DragDropCommand(AddressOf Me.OnDrop)
        Public Overridable Property MouseMoveCmd As System.Windows.Input.ICommand = New MouseMoveCommand(AddressOf Me.OnMouseMove)
        Public Overridable Property MouseDownCmd As System.Windows.Input.ICommand = New MouseDownCommand(AddressOf Me.OnMouseDown)
#End Region

#End Region

#Region " -- properties and functions in support of Commands -- "

        Public Const ADDABLE_TO_SEQUENCE_STEP_TYPE As String = "AddableToSequenceStep"
        ''' <summary>
        ''' The format name under which OnMouseMove stores this view model in the drag data. A drop
        ''' target must ask for the same name to read it back.
        ''' </summary>
        Public Overridable Property DragDropDataType As String = ADDABLE_TO_SEQUENCE_STEP_TYPE

        Public Overridable Property MouseDownPosition As System.Windows.Point
            Get
                Return Me._MouseDownPosition
            End Get
            Set(value As System.Windows.Point)
                Me._MouseDownPosition = value
            End Set
        End Property

        Public Overridable Sub OnDrop(e As System.Windows.DragEventArgs)
        End Sub

        Public Overridable Sub OnDragEnter(e As System.Windows.DragEventArgs)
        End Sub

        Public Overridable Sub OnDragLeave(e As System.Windows.DragEventArgs)
        End Sub

        Public Overridable Sub OnMouseMove(e As System.Windows.Input.MouseEventArgs)
            If e.LeftButton = System.Windows.Input.MouseButtonState.Pressed Then
                ' The straight-line distance between the press point and the current point. For
                ' example, a press at (10, 10) with the pointer now at (13, 14) gives sqrt(9 + 16)
                ' = 5, which meets the threshold of 5 and starts a drag. A pointer at (13, 13)
                ' gives about 4.24, so no drag starts.
                Dim distance As Double = Math.Sqrt((Math.Pow((Me.MouseDownPosition.X - e.GetPosition(Nothing).X), 2)) + (Math.Pow((Me.MouseDownPosition.Y - e.GetPosition(Nothing).Y), 2)))
                ' The event is marked handled whenever the left button is held, even while the
                ' movement is still below the threshold.
                e.Handled = True
                ' This check is here to prevent very small movements from starting the DragDrop operation.
                If Math.Abs(distance) >= MINIMUM_DRAG_THRESHOLD Then
                    Try
                        Dim dragDropData As New System.Windows.DataObject(Me.DragDropDataType, Me)
                        ' DoDragDrop does not return until the drag operation ends, and it offers
                        ' drop targets only the move effect.
                        System.Windows.DragDrop.DoDragDrop(e.Source, dragDropData, System.Windows.DragDropEffects.Move)
                    Catch top_ex As ArgumentException
                        ' Cannot drag things to the tree that are not valid targets.
                        MsgBox($"Cannot drag and drop this item. {top_ex.Message}", vbOKOnly, "Spikemark")
                    End Try
                End If
            End If
        End Sub

        Public Overridable Sub OnMouseDown(e As System.Windows.Input.MouseEventArgs)
            ' Press and move positions are both taken relative to a Nothing element, so they share
            ' one coordinate space and their difference is meaningful.
            Me.MouseDownPosition = e.GetPosition(TryCast(Nothing, System.Windows.IInputElement))
        End Sub
#End Region

#End Region

    End Class

End Namespace
