Imports Zenletix.SpikemarkCore.Movements

Namespace GoableCollections

''' <inheritdoc/>
Public Class MotorGroupExecuteeCollection
    Inherits GoableCollection
    ''' <inheritdoc/>
    Public Sub New()
        ' Accepts only MotorMovement and types derived from it. Anything else makes Insert throw.
        MyBase.New(GetType(MotorMovement))
    End Sub



    ''' <summary>
    ''' Adds a motor movement to the collection.
    ''' </summary>
    ''' <param name="movement">The motor movement to add.</param>
    Public Sub AddMotorMovement(movement As MotorMovement)
        MyBase.Add(movement)

    End Sub

End Class
End Namespace
