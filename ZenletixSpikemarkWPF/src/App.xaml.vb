' Sets up the whole application at startup and builds the show the user starts with. Startup
' routes every unhandled exception source to crash reporting and configures how reports are stored
' and sent. It sets up the activity log, loads the machine library and applies the theme.
' StuffShow later reads the current user's registry key and either opens the stored default show
' through the given open command or builds a starter show from the already loaded library. On exit
' the activity log is flushed.
Imports System.Reflection
Imports System.Windows
Imports ZENLETIX.Logging
Imports Microsoft.Win32
Imports Zenletix.SpikemarkCore
Imports Zenletix.SpikemarkCore.Persistence
Imports Zenletix.SpikemarkCore.MachineLibrary

Partial Public Class Application
    Inherits System.Windows.Application
    Dim _registered As Boolean = False

    Private Sub Application_DispatcherUnhandledException(sender As Object, e As System.Windows.Threading.DispatcherUnhandledExceptionEventArgs) Handles Me.DispatcherUnhandledException
        ' The exception is written to the activity log before the blocking message box appears, so
        ' the log already holds it while the user reads the dialog.
        ActivityLog.LogException(e.Exception)
        MessageBox.Show("Yikes! An unhandled error has occured. Please report this error to support@stagetools.example. A zip file with a crash report can be found on your Desktop (Exception_XXX.zip). Please include that zip file with your email. The error encountered was:  " & e.Exception.Message, "Critical Error", MessageBoxButton.OK, MessageBoxImage.Exclamation, MessageBoxResult.OK, MessageBoxOptions.DefaultDesktopOnly)
    End Sub

    Private Sub Application_Exit(sender As Object, e As System.Windows.ExitEventArgs) Handles Me.[Exit]
        ' Flushing here writes out anything ActivityLog still buffers.
        ActivityLog.Flush()
    End Sub

    Public Sub StuffShow(openCmd As Commands.FileCommands.OpenCommand)
        ' The key is opened read-only and comes back Nothing when the user has never stored
        ' settings, which is the first branch below.
        Dim regKey As RegistryKey = Registry.CurrentUser.OpenSubKey(SpikemarkCore.Authorization.REGISTRY_PATH, False)

        If regKey Is Nothing Then 'Not registered, no problem, we'll see how the demo does
            LoadZENLETIXDefaultShow()
            Exit Sub
        End If

        ' The address chosen in the options; the show keeps its own while none is stored.
        Dim spikemarkIP As String = CStr(regKey.GetValue(SpikemarkCore.Authorization.SPIKEMAKR_IP, Nothing))
        If Not String.IsNullOrEmpty(spikemarkIP) Then Show.Instance.SpikemarkIPAddr = spikemarkIP

        Dim showPath As String = CStr(regKey.GetValue(SpikemarkCore.Authorization.DEFAULT_SHOW_REGISTER_NAME, Nothing))

        If String.IsNullOrEmpty(showPath) Then
            'Registered but there isn't a default show set. Load the default one.
            LoadZENLETIXDefaultShow()
        Else
            ' openCmd is only used on this path, so it matters only when the registry holds a
            ' non-empty show path.
            openCmd.OpenFileWithName(showPath)
        End If
    End Sub

    ''' <summary>
    ''' Builds a starter show with one stagehand motor, one cue selected and four playbacks, using
    ''' whatever the machine library loaded at startup.
    ''' </summary>
    Private Sub LoadZENLETIXDefaultShow()

        For i = 1 To 1
            If MachineLibrary.Instance.Items.Count > 0 Then
                ' The name match ignores case, and only the first matching library item's motor is
                ' taken.
                Dim push As Motor = MachineLibrary.Instance.Items.Where(Function(item) item.Name.Equals("Pushstick V2", StringComparison.OrdinalIgnoreCase)).[Select](Function(item) item.Motor).FirstOrDefault
                If push Is Nothing Then
                    ' With no "Pushstick V2" in a non-empty library, the first library entry is
                    ' used instead and the motor takes that entry's name.
                    push = Show.Instance.Stagehands.AddNewMotor(MachineLibrary.Instance.Items.First.Motor, False)
                    push.Name = MachineLibrary.Instance.Items.First.Name
                Else
                    ' The name is set back to the exact casing because the lookup above ignored
                    ' case, and the motor's simulation flag is copied from the cue selection
                    ' manager so it matches the show's current mode.
                    push.Name = "Pushstick V2"
                    Show.Instance.Stagehands.Add(push)
                    push.IsSimulating = Show.Instance.CueSelectionManager.IsSimulating
                End If
            Else
                ' An empty library still yields one motor, from the parameterless overload.
                Show.Instance.Stagehands.AddNewMotor()
            End If
        Next
        For i = 1 To 1
            ' The single cue gets number 1 from the loop counter.
            Dim cue As New Cue(i)
            cue.Description = "First cue"
            Show.Instance.Cues.InsertOrdered(cue)
        Next
        For i = 1 To 4 'Playbacks
            Show.Instance.PlaybackManager.AddPlayback()
        Next
        ' Cues.First cannot fail here, because a cue was just inserted.
        Show.Instance.CueSelectionManager.SelectedCue = Show.Instance.Cues.First
        Show.Instance.NewShowstopper() 'Reset show state called on Cue selected changing because of VB property weirdness (auto property initializers)
    End Sub

    ''' <summary>
    ''' Only shows a message; nothing is read or written.
    ''' </summary>
    Sub ShowRegistration()
        MsgBox("Spikemark is now free, no need to register.")
    End Sub

    Private Sub Application_Startup(sender As Object, e As StartupEventArgs) Handles Me.Startup
        ' Three sources of unhandled exceptions go to NBug: the AppDomain, the WPF dispatcher and
        ' unobserved Task exceptions.
        AddHandler AppDomain.CurrentDomain.UnhandledException, AddressOf NBug.Handler.UnhandledException
        AddHandler Application.Current.DispatcherUnhandledException, AddressOf NBug.Handler.DispatcherUnhandledException
        AddHandler TaskScheduler.UnobservedTaskException, AddressOf NBug.Handler.UnobservedTaskException

        Ab3d.Licensing.DXEngine.LicenseHelper.SetLicense("Example Stage Tools Inc.", "TeamDeveloperLicense", "YOUR-DXENGINE-LICENSE-KEY")

        Ab3d.Licensing.PowerToys.LicenseHelper.SetLicense("Example Stage Tools Inc.", "TeamDeveloperLicense", "YOUR-POWERTOYS-LICENSE-KEY")

        ' NBug shows no UI of its own, keeps no log on disk and waits 5 before sending.
        NBug.Settings.UIMode = NBug.Enums.UIMode.None
        NBug.Settings.WriteLogToDisk = False
        NBug.Settings.SleepBeforeSend = 5
        ' Crash report zips go to the desktop, which is where the dispatcher handler's message
        ' tells the user to look.
        NBug.Settings.StoragePath = Environment.GetFolderPath(Environment.SpecialFolder.Desktop)
        NBug.Settings.AddDestinationFromConnectionString("Type=Mail;From=bugs@stagetools.example;Port=465;SmtpServer=smtp.gmail.com;To=support@stagetools.example;UseAttachment=True;UseAuthentication=True;UseSsl=True;Username=bugs@stagetools.example;Password=YOUR_SMTP_PASSWORD;")
        NBug.Settings.ReleaseMode = True ' false= send reports if debugger is attached, true = do not send reports if debugger is attached

        ' The log is set up before the library load and theme setup below run.
        ActivityLog.SetUp()

        ' The library is loaded once here, before the main window builds the starter show from
        ' it (StuffShow looks up "Pushstick V2").
        MachineLibrary.Instance.LoadDefaultLibrary()

        ' LoadDefaults has to run before SetupTheme so the theme is applied from loaded values.
        Dim tm As New ThemeManager
        tm.LoadDefaults()
        tm.SetupTheme()

    End Sub

    ''' <summary>
    ''' Each read builds a new AssemblyInfo from the executing assembly; nothing is cached.
    ''' </summary>
    Friend ReadOnly Property Info() As ApplicationServices.AssemblyInfo
        Get
            Return New ApplicationServices.AssemblyInfo(Assembly.GetExecutingAssembly())
        End Get
    End Property
End Class
