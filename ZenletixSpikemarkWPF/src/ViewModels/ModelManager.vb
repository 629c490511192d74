Imports Zenletix.SpikemarkWPF.Models

Namespace ViewModels
    ''' <summary>
    ''' Holds the models the window layout and the show file share: the Showstopper node tree and
    ''' the stagehand tag manager. ModelPersistenceManager replaces the tag manager when a show is
    ''' loaded, so holders of the old one follow the StagehandTagManager change notification.
    ''' </summary>
    Public Class ModelManager
        Inherits BaseViewModel

        Private Shared _instance As ModelManager

        Public Shared ReadOnly Property Instance As ModelManager
            Get
                If _instance Is Nothing Then _instance = New ModelManager()
                Return _instance
            End Get
        End Property

        Private Sub New()
            MyBase.New(False)
        End Sub

        Public ReadOnly Property ShowstopperModel As New ShowstopperVM()

        Private _stagehandTagManager As StagehandTagManager
        Public Property StagehandTagManager As StagehandTagManager
            Get
                Return _stagehandTagManager
            End Get
            Set(value As StagehandTagManager)
                If value IsNot _stagehandTagManager Then
                    _stagehandTagManager = value
                    NotifyPropertyChanged("StagehandTagManager")
                End If
            End Set
        End Property

    End Class
End Namespace
