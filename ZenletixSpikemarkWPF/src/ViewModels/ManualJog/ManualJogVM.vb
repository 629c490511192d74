' Picks the jog panel view model for a stagehand selection by passing the selection along a linked
' chain of responders. Each concrete HandleJog tests one classification of the
' IdentityStagehandList. On a match it may build a matching jog manager and a summary Message,
' then returns itself; otherwise it forwards to NextResponder, and a last link with no match
' returns Nothing. The caller has to link NextResponder instances first, and because several
' responders test overlapping flags, the link order decides which one answers. Assigning Control
' makes this view model that control's DataContext.
Imports System.Windows.Controls
Imports Zenletix.SpikemarkCore
Imports Zenletix.SpikemarkCore.Auth.Aspects
Imports Zenletix.SpikemarkCore.Auth
Imports Zenletix.SpikemarkCore.Jogging


Namespace ViewModels.ManualJog
''' <summary>
''' Base of the responders; the shown subclasses pass sender and previousHandler down the chain
''' unchanged and read neither of them.
''' </summary>
Public MustInherit Class ManualJogVM
    Inherits BaseViewModel

    Protected _control As Control
    Protected _jogEnabled As Boolean
    Protected _message As String

    Public Property Control() As Control
        Get
            Return _control
        End Get
        Set(value As Control)
            ' Reference comparison, so assigning the same control again neither rebinds its
            ' DataContext nor raises a change notification.
            If value IsNot _control Then
                _control = value
                _control.DataContext = Me

                NotifyPropertyChanged("Control")
            End If
        End Set
    End Property

    Public Property Message() As String
        Get
            Return _message
        End Get
        Set(value As String)
            ' VB string inequality treats Nothing and an empty string as equal, so clearing a
            ' message that was never set raises no notification.
            If value <> _message Then
                _message = value
                NotifyPropertyChanged("Message")
            End If
        End Set
    End Property

    Private _JogManager As IJogManager
    'true if the jogEnablePanel is enabled and interactive
    Public Overridable Property JogEnabled() As Boolean
        Get
            Return _jogEnabled
        End Get
        Set(value As Boolean)
            If value <> _jogEnabled Then
                _jogEnabled = value
                NotifyPropertyChanged("JogEnabled")
            End If
        End Set
    End Property



    'This is used to determine how the enable button should be treated both on the ui and what command types it sends
    Public Overridable Property JogManager() As IJogManager
        Get
            Return _JogManager
        End Get
        Set(value As IJogManager)
            _JogManager = value
        End Set
    End Property

    ''' <summary>
    ''' Returns the responder that accepted the selection: this instance, one further down the
    ''' chain, or Nothing when no link matches.
    ''' </summary>
    Public MustOverride Function HandleJog(sender As Object, previousHandler As ManualJogVM, stagehandsToJog As IdentityStagehandList) As ManualJogVM

    ''' <summary>
    ''' StartJog and EndJog do nothing here; subclasses may override them to act when a jog begins
    ''' or ends.
    ''' </summary>
    Public Overridable Sub StartJog()

    End Sub

    Public Overridable Sub EndJog()

    End Sub

    ''' <summary>
    ''' Next link in the responder chain; Nothing marks the end, where an unmatched selection yields
    ''' Nothing.
    ''' </summary>
    Private _NextResponder As ManualJogVM
    Public Property NextResponder() As ManualJogVM
        Get
            Return _NextResponder
        End Get
        Set(ByVal Value As ManualJogVM)
            _NextResponder = Value
        End Set
    End Property
End Class

Public Class GroupsAndMotorsJogVM
    Inherits MotorsJogVM
    Public Overrides Function HandleJog(sender As Object, previousHandler As ManualJogVM, stagehandsToJog As IdentityStagehandList) As ManualJogVM

        ' A fresh manager is built on every match, so the message counts come from the current
        ' selection and not an earlier one.
        If stagehandsToJog.IsGroupsAndMotors Then
            Me.JogManager = New GroupsAndMotorsJogManager(stagehandsToJog)

            'Set Label
            Dim lowTier As String = If(Me.JogManager.Stagehands.UngroupedMotors.Count() = 1, "single", "singles")
            Dim partialGroupsCount = Me.JogManager.Stagehands.PartialGroups.Count()
            Dim wholeGroupText As String = If(Me.JogManager.Stagehands.Groups.Count() = 1, "group", "groups")

            ' Three lines of text; e.g. 2 ungrouped motors, 1 partial group and 1 whole group give
            ' "2 singles", "1 from groups", "1 whole group".
            Message = String.Format("{0} {1}", Me.JogManager.Stagehands.UngroupedMotors().Count, lowTier) & vbCrLf &
                            String.Format("{0} from groups", Me.JogManager.Stagehands.PartialGroups().Count) & vbCrLf &
                        String.Format("{0} whole {1}", Me.JogManager.Stagehands.Groups.Count(), wholeGroupText)

            Return Me
        ElseIf NextResponder IsNot Nothing Then
            Return NextResponder.HandleJog(sender, previousHandler, stagehandsToJog)
        End If

        Return Nothing
    End Function
End Class


Public Class GroupsJogVM
    Inherits MotorsJogVM

    Public Overrides Function HandleJog(sender As Object, previousHandler As ManualJogVM, stagehandsToJog As IdentityStagehandList) As ManualJogVM

        If stagehandsToJog.IsGroups Then
            Jogmanager = New GroupsJogManager(stagehandsToJog)

            ' The plural is used only above one: 3 gives "3 groups" and 1 gives "1 group".
            Dim text As String = If(Jogmanager.Stagehands.Items.Count() > 1, "groups", "group")
            Message = String.Format("{0} {1}", Jogmanager.Stagehands.Items.Count(), text)
            Return Me

        ElseIf NextResponder IsNot Nothing Then
            Return NextResponder.HandleJog(sender, previousHandler, stagehandsToJog)
        End If

        Return Nothing
    End Function
End Class

Public Class InvalidJogVM
    Inherits ManualJogVM

    ''' <summary>
    ''' Message and an EmptyJogManager are fixed at construction because this responder never builds
    ''' a manager for a selection.
    ''' </summary>
    Public Sub New()
        Message = "Can't jog the selected stagehands."
        JogManager = New EmptyJogManager
    End Sub

    Public Overrides Function HandleJog(sender As Object, previousHandler As ManualJogVM, stagehandsToJog As IdentityStagehandList) As ManualJogVM

        ' Also claims partial-groups and groups-and-motors selections, so PartialGroupsJogVM and
        ' GroupsAndMotorsJogVM only get those selections if they come before this responder in the
        ' chain.
        If stagehandsToJog.IsVariousStagehands OrElse stagehandsToJog.IsPartialGroups OrElse stagehandsToJog.IsGroupsAndMotors Then
            Return Me
        ElseIf NextResponder IsNot Nothing Then
            Return NextResponder.HandleJog(sender, previousHandler, stagehandsToJog)
        End If
        Return Nothing
    End Function
End Class


Public Class LockedPartialGroupJogVM
    Inherits ManualJogVM

    Public Sub New()
        Message = "Selected stagehands are not allowed " & vbCrLf & "to move without their full group."
        JogManager = New EmptyJogManager
    End Sub

    Public Overrides Function HandleJog(sender As Object, previousHandler As ManualJogVM, stagehandsToJog As IdentityStagehandList) As ManualJogVM

        ' Matches locked partial groups and returns this fixed-message responder without building
        ' a manager.
        If stagehandsToJog.IsLockedPartialGroups Then
            Return Me
        ElseIf NextResponder IsNot Nothing Then
            Return NextResponder.HandleJog(sender, previousHandler, stagehandsToJog)
        End If
        Return Nothing
    End Function

End Class

Public Class PartialGroupsJogVM
    Inherits MotorsJogVM

    Public Overrides Function HandleJog(sender As Object, previousHandler As ManualJogVM, stagehandsToJog As IdentityStagehandList) As ManualJogVM

        If stagehandsToJog.IsPartialGroups Then
            Jogmanager = New PartialGroupsJogManager(stagehandsToJog)

            ' e.g. 2 items give "2 motors from groups" and 1 gives "1 motor from groups".
            Dim text As String = If(Me.JogManager.Stagehands.Items.Count() > 1, "motors", "motor")
            Message = String.Format("{0} {1} from groups", Me.JogManager.Stagehands.Items.Count(), text)
            Return Me

        ElseIf NextResponder IsNot Nothing Then
            Return NextResponder.HandleJog(sender, previousHandler, stagehandsToJog)
        End If
        Return Nothing
    End Function
End Class

Public Class UngroupedMotorsJogVM
    Inherits MotorsJogVM

    Public Overrides Function HandleJog(sender As Object, previousHandler As ManualJogVM, stagehandsToJog As IdentityStagehandList) As ManualJogVM
        ' Same pattern as the group responders: on a match it builds a MotorsJogManager, uses the
        ' plural only above one, and returns itself.
        If stagehandsToJog.IsUngroupedMotors Then
            JogManager = New MotorsJogManager(stagehandsToJog)
            Dim text As String = If(Me.JogManager.Stagehands.Items.Count() > 1, "motors", "motor")
            Message = String.Format("{0} {1}", Me.JogManager.Stagehands.Items.Count(), text)
            Return Me
        ElseIf NextResponder IsNot Nothing Then
            Return NextResponder.HandleJog(sender, previousHandler, stagehandsToJog)
        End If
        Return Nothing
    End Function
End Class
End Namespace
