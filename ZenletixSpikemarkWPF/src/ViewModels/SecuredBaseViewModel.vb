' Base view model that asks an AuthEditModeController, built around the instance itself, for each
' property's edit mode and turns that mode into a WPF visibility or an enabled flag. Both helpers
' query the controller on every call, so their results follow its current answers.
Imports System.ComponentModel
Imports System.Runtime.CompilerServices
Imports System.Windows

Namespace ViewModels
    Public MustInherit Class SecuredBaseViewModel
        Inherits BaseViewModel

        Public Property AuthController As Zenletix.SpikemarkWPF.Auth.AuthEditModeController

        Public Property SecuredClass As Zenletix.SpikemarkCore.Auth.SecuredClass

        Public Sub New()
            MyBase.New(False)
            ' Passing Me hands the controller an object whose derived constructors have not yet
            ' run; the property is publicly settable, so a subclass can replace the controller
            ' later.
            AuthController = New Zenletix.SpikemarkWPF.Auth.AuthEditModeController(Me)
        End Sub

        Public Function GetVisibilityForProperty(propName As String) As Visibility
            Dim tmpReturnVal As Visibility
            Select Case Me.AuthController.GetEditModeForProperty(propName)
                Case Zenletix.SpikemarkCore.Auth.AuthUtilities.EditModeType.ReadWrite
                    tmpReturnVal = Visibility.Visible
                Case Zenletix.SpikemarkCore.Auth.AuthUtilities.EditModeType.Read
                    tmpReturnVal = Visibility.Visible
                Case Zenletix.SpikemarkCore.Auth.AuthUtilities.EditModeType.Hidden
                    ' Hidden keeps the element's layout space, unlike Collapsed, while Read
                    ' stays visible. Any other edit mode leaves the default, Visible.
                    tmpReturnVal = Visibility.Hidden
            End Select
            Return tmpReturnVal
        End Function

        Public Function GetEnabledStateForProperty(propName As String) As Boolean
            ' Only ReadWrite enables; Read, Hidden and any unmatched mode all yield False, the
            ' Boolean default.
            Dim tmpReturnVal As Boolean
            Select Case Me.AuthController.GetEditModeForProperty(propName)
                Case Zenletix.SpikemarkCore.Auth.AuthUtilities.EditModeType.ReadWrite
                    tmpReturnVal = True
                Case Zenletix.SpikemarkCore.Auth.AuthUtilities.EditModeType.Read
                    tmpReturnVal = False
                Case Zenletix.SpikemarkCore.Auth.AuthUtilities.EditModeType.Hidden
                    tmpReturnVal = False
            End Select
            Return tmpReturnVal
        End Function

    End Class

End Namespace
