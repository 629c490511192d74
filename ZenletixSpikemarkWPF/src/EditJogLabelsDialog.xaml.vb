' Dialog that lets the user edit the forward and reverse jog labels, binding its fields to its own
' properties and raising PropertyChanged on each change. A caller passes the current labels to the
' constructor, shows the dialog, and reads ForwardLabel and ReverseLabel afterwards; OK sets
' DialogResult to True.
Imports System.Runtime.CompilerServices
Imports System.ComponentModel
Imports System.Windows

''' <summary>
'''     Interaction logic for EditJogLabelsDialog.xaml
''' </summary>
Partial Public Class EditJogLabelsDialog
    Implements INotifyPropertyChanged

    Event PropertyChanged(sender As Object, args As PropertyChangedEventArgs) Implements INotifyPropertyChanged.PropertyChanged

    Private _forwardLabel As String = ""
    Public Property ForwardLabel As String
        Get
            Return _forwardLabel
        End Get

        Set(value As String)
            ' Notifies only on a real change; VB treats Nothing and "" as equal here, so assigning
            ' Nothing over "" keeps "" and raises nothing.
            If _forwardLabel <> value Then
                _forwardLabel = value
                NotifyPropertyChanged("ForwardLabel")
            End If
        End Set
    End Property

    Private _reverseLabel As String = ""
    Public Property ReverseLabel As String
        Get
            Return _reverseLabel
        End Get

        Set(value As String)
            If _reverseLabel <> value Then
                _reverseLabel = value
                NotifyPropertyChanged("ReverseLabel")
            End If
        End Set
    End Property

    Public Sub New(fwdLabel As String, revLabel As String)

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        DataContext = Me

        ' DataContext is already set, so these assignments reach the bound fields through
        ' PropertyChanged.
        ForwardLabel = fwdLabel
        ReverseLabel = revLabel
    End Sub

    Private Sub btnUpdate_Click(sender As Object, e As RoutedEventArgs) Handles btnOk.Click
        DialogResult = True
        Close()
    End Sub

    ''' <summary>
    ''' CallerMemberName fills in the calling member's name when none is passed; the setters pass
    ''' theirs explicitly.
    ''' </summary>
    Protected Overridable Sub NotifyPropertyChanged(<CallerMemberName> Optional ByVal propertyName As [String] = "")
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub
End Class
