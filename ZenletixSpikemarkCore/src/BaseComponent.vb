Imports System.ComponentModel
Imports System.Runtime.CompilerServices
Imports ZENLETIX.Logging
Imports System.Linq.Expressions

''' <summary>
''' Base for data-bound objects: NotifyPropertyChanged raises PropertyChanged, and when a setter
''' calls it with no argument, CallerMemberName supplies that property's name.
''' </summary>
Public Class BaseComponent
    Implements INotifyPropertyChanged

    ' Basic methods and properties for all databound objects

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Protected Overridable Sub NotifyPropertyChanged(<CallerMemberName> Optional propertyName As String = "")
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub

End Class
