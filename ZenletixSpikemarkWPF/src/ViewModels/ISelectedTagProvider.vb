Imports System.ComponentModel
Imports Zenletix.SpikemarkWPF.Models
Imports Zenletix.SpikemarkWPF.ViewModels.Stagehands

Namespace ViewModels
    ''' <summary>
    ''' Gives the tag commands the tag manager and the tag the user has picked. PropertyChanged
    ''' tells them when the picked tag changes.
    ''' </summary>
    Public Interface ISelectedTagProvider
        Inherits INotifyPropertyChanged

        Property TagManager As StagehandTagManager

        Property SelectedExistingTag As Tag(Of StagehandVM)

        Property SelectedCommonTag As Tag(Of StagehandVM)

    End Interface
End Namespace
