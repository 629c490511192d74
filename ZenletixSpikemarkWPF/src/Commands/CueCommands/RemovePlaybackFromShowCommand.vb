' Removes a playback, given by number as the command parameter, from every cue in the collection
' and then from the playback manager. Nothing is removed or logged when no playback has that
' number, when it has an armed go trigger, or when any of its active sequences is running. Cues
' are updated before the manager drops the playback.
Option Explicit On
Option Strict On

Imports Zenletix.Logging
Imports Zenletix.SpikemarkCore
Imports Zenletix.SpikemarkCore.Auth.Aspects

Namespace Commands.CueCommands
    Public Class RemovePlaybackFromShowCommand
        Inherits SecuredCommand

        Private _pbManager As IPlaybackManager
        Private _cues As CueCollection
        Private _Name As String = "Remove Playback From Show"


#Region "Constructors"

        Public Sub New(ByVal pbManager As IPlaybackManager, ByVal cues As CueCollection)
            MyBase.New()

            _pbManager = pbManager
            _cues = cues

        End Sub

#End Region


#Region "Base Method"

        ''' <summary>
        ''' Gets the Name of this command.
        ''' </summary>
        Protected Overrides ReadOnly Property Name As String
            Get
                Return _Name
            End Get
        End Property

        Protected Overrides Function SecureCanExecute(parameter As Object) As Boolean
            If _cues Is Nothing Then Return False
            If _pbManager Is Nothing Then Return False
            Return True
        End Function

        <AuthorizationAspect(PermissionName:="Goable Editor")>
        Protected Overrides Sub SecureExecute(parameter As Object)

            ' CInt converts numeric values and numeric strings; a Nothing parameter becomes 0, and
            ' a non-numeric value throws.
            Dim playbackNumber As Integer = CInt(parameter)
            Dim pb As Playback = _pbManager.GetPlaybackByNumber(playbackNumber)
            If pb IsNot Nothing AndAlso _
                pb.ArmedPlaybackGoTrigger Is Nothing Then
                For Each s As Sequence In pb.ActiveSequences
                    If s.State.IsRunning Then
                        ' Leaving here leaves every cue and the manager unchanged.
                        Exit Sub
                    End If
                Next

                ActivityLog.LogInfo(Name, String.Format("Removing playback {0} from show", pb.Number))

                'need to remove the playback number from each cue
                For Each thisCue As Cue In _cues
                    ' Each cue is cleared by the playback's own Number, while the manager removal
                    ' below uses the parsed parameter.
                    thisCue.RemovePlayback(pb.Number)
                Next
                _pbManager.RemovePlayback(playbackNumber)
            End If

        End Sub

#End Region

    End Class
End Namespace
