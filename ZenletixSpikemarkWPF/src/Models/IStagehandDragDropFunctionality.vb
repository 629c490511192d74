' Drag-and-drop steps for stagehands: starting a drag or move from an element, feedback, entering
' a drop zone, and returning the dropped stagehands.
Imports Zenletix.SpikemarkWPF.ViewModels.Stagehands

Namespace Models

    Public Interface IStagehandDragDropFunctionality


        Sub StartDragDrop(sender As FrameworkElementData, e As ICCIMouseArgs)
        Sub BeginMove(sender As FrameworkElementData, e As ICCIMouseArgs)
        Sub GiveFeedback()
        Sub EnterDropZone(e As ICCIDragArgs)
        Function DropHappened(e As ICCIDragArgs) As List(Of StagehandVM)
    End Interface

End Namespace
