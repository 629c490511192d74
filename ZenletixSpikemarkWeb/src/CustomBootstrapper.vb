Imports Nancy
Imports Nancy.TinyIoc
Imports Zenletix.SpikemarkCore

''' <summary>
''' Nancy's default bootstrapper, with the show put into its application container, so Nancy can
''' build PendantModule with the show it serves.
''' </summary>
Public Class CustomBootstrapper
    Inherits DefaultNancyBootstrapper

    Private ReadOnly _show As Show

    Public Sub New(show As Show)
        _show = show
    End Sub

    ''' <summary>
    ''' Registers the show after the default registrations, so this instance is the one every
    ''' module gets.
    ''' </summary>
    Protected Overrides Sub ConfigureApplicationContainer(container As TinyIoCContainer)
        MyBase.ConfigureApplicationContainer(container)
        container.Register(Of Show)(_show)
    End Sub

End Class
