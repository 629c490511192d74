Imports Zenletix.SpikemarkCore

Namespace Models
    ''' <summary>
    ''' Flat copy of one output of an Fx unit for the web interface. The caller sets Output and
    ''' OutputName; the unit's ID and Name come from the Fx.
    ''' </summary>
    Public Class SimpleFx
        Public Property ID As Guid
        Public Property Name As String
        Public Property Output As Integer
        Public Property OutputName As String

        Public Sub New(fx As Fx)
            ID = fx.ID
            Name = fx.Name
        End Sub
    End Class
End Namespace
