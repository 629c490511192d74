''' <summary>
''' Navigates movements held as OldMovement records: next, previous, first and last, nearest
''' previous and next, and lookup by parent movement.
''' </summary>
Public Interface IMovementList
    Function GetNextMovement(oldMovement As Persistence.V2.Models.OldMovement) As Persistence.V2.Models.OldMovement
    Function GetPrevMovement(oldMovement As Persistence.V2.Models.OldMovement) As Persistence.V2.Models.OldMovement
    Function GetFirstMovement() As Persistence.V2.Models.OldMovement
    Function GetLastMovement() As Persistence.V2.Models.OldMovement
    Function GetNearestPrevMovement(oldMovement As Persistence.V2.Models.OldMovement) As Persistence.V2.Models.OldMovement
    Function GetNearestNextMovement(oldMovement As Persistence.V2.Models.OldMovement) As Persistence.V2.Models.OldMovement
    Function GetMovementByParent(parentOldMovement As Persistence.V2.Models.OldMovement) As Persistence.V2.Models.OldMovement
    ''' <summary>
    ''' IDs are Double-typed: GetNextNewValidID supplies a fresh one, and HasKey checks whether an
    ''' ID is already present.
    ''' </summary>
    Function GetNextNewValidID() As Double
    Function HasKey(ID As Double) As Boolean
End Interface
