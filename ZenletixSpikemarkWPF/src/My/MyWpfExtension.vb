#If _MyType <> "Empty" Then

Namespace My
    ''' <summary>
    ''' Module used to define the properties that are available in the My Namespace for WPF projects.
    ''' </summary>
    <Global.Microsoft.VisualBasic.HideModuleName()> _
    Module MyWpfExtension
        ''' <summary>
        ''' Each provider builds its object on the first GetInstance call, not when the module
        ''' loads. Nothing in this module is created until one of the properties below is read.
        ''' </summary>
        Private s_Computer As New ThreadSafeObjectProvider(Of Global.Microsoft.VisualBasic.Devices.Computer)
        ''' <summary>
        ''' Like s_Computer, this provider builds its User object only when the User property below
        ''' is first read. Application, by contrast, has no provider and reads Application.Current
        ''' afresh on every call.
        ''' </summary>
        Private s_User As New ThreadSafeObjectProvider(Of Global.Microsoft.VisualBasic.ApplicationServices.User)
        ''' <summary>
        ''' Every window reached through My.Windows lives in the fields of the MyWindows object this
        ''' provider returns.
        ''' </summary>
        Private s_Windows As New ThreadSafeObjectProvider(Of MyWindows)
        ''' <summary>
        ''' Built with Log's parameterless constructor on the first read of My.Log. Nothing in this
        ''' module names a source or adds listeners, so the log uses whatever Log sets up by
        ''' default.
        ''' </summary>
        Private s_Log As New ThreadSafeObjectProvider(Of Global.Microsoft.VisualBasic.Logging.Log)

        ''' <summary>
        ''' Returns the application object for the running application
        ''' </summary>
        <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")> _
        Friend ReadOnly Property Application() As Application
            Get
                ' CType throws InvalidCastException if Application.Current holds an Application of
                ' some other type. It passes Nothing through unchanged when no WPF Application
                ' object has been created yet, so callers must allow for Nothing.
                Return CType(Global.System.Windows.Application.Current, Application)
            End Get
        End Property

        ''' <summary>
        ''' Returns information about the host computer.
        ''' </summary>
        <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")> _
        Friend ReadOnly Property Computer() As Global.Microsoft.VisualBasic.Devices.Computer
            Get
                ' Repeated My.Computer reads hand back the provider's cached object rather than
                ' building a new Devices.Computer each time.
                Return s_Computer.GetInstance()
            End Get
        End Property
        ''' <summary>
        ''' Returns information for the current Web user.
        ''' </summary>
        <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")> _
        Friend ReadOnly Property User() As Global.Microsoft.VisualBasic.ApplicationServices.User
            Get
                ' Whatever the summary says about Web users, the object returned is a plain
                ' ApplicationServices.User taken from the provider, and nothing in this module
                ' ties it to a web request.
                Return s_User.GetInstance()
            End Get
        End Property
        ''' <summary>
        ''' Returns the application log.
        ''' </summary>
        <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")> _
        Friend ReadOnly Property Log() As Global.Microsoft.VisualBasic.Logging.Log
            Get
                ' Code that first logs through My.Log pays for creating the Log object at that
                ' moment, not at startup.
                Return s_Log.GetInstance()
            End Get
        End Property

        ''' <summary>
        ''' Provides access to WPF windows defined in this project.
        ''' </summary>
        <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")> _
        Friend ReadOnly Property Windows() As MyWindows
            <Global.System.Diagnostics.DebuggerHidden()> _
            Get
                ' DebuggerHidden on this getter keeps the debugger from stepping into the provider
                ' lookup whenever code reads My.Windows.
                Return s_Windows.GetInstance()
            End Get
        End Property

        ''' <summary>
        ''' Holds one property per window, written out below, each going through
        ''' Create__Instance__ and Dispose__Instance__. EditorBrowsable Never hides the class itself
        ''' from completion lists.
        ''' </summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)> _
        Friend NotInheritable Class MyWindows
            ''' <summary>
            ''' Creates a window only when the caller's field is Nothing. A non-Nothing instance is
            ''' returned unchanged, so repeated reads of one property share one window. The New
            ''' constraint is what permits New T(), so every window type listed below must have a
            ''' public parameterless constructor. DebuggerHidden keeps the debugger from stepping
            ''' into this method.
            ''' </summary>
            <Global.System.Diagnostics.DebuggerHidden()> _
            Private Shared Function Create__Instance__(Of T As {New, Global.System.Windows.Window})(ByVal instance As T) As T
                ' Only the Nothing path touches s_WindowBeingCreated; handing back an existing
                ' instance leaves the table as it was.
                If instance Is Nothing Then
                    ' Nothing here means no window has yet been created through this class on the
                    ' current thread. No key can be pending, so the table only needs creating.
                    If s_WindowBeingCreated IsNot Nothing Then
                        ' A key for T means a window of this type is still being created on this
                        ' thread. In particular, a window whose constructor
                        ' reads its own My.Windows property finds its key here. It gets
                        ' InvalidOperationException instead of re-entering New T() until the stack
                        ' overflows.
                        If s_WindowBeingCreated.ContainsKey(GetType(T)) Then
                            ' Example: if MainWindow's constructor reads My.Windows.MainWindow,
                            ' that getter passes in the still-Nothing m_MainWindow, finds
                            ' GetType(MainWindow) already in the table and throws here. Reading a
                            ' window of another type from a constructor passes this check, because
                            ' its key is different.
                            Throw New Global.System.InvalidOperationException("The window cannot be accessed via My.Windows from the Window constructor.")
                        End If
                    Else
                        ' The table is created here on demand, not in the field declaration,
                        ' because a ThreadStatic field's initializer would run only on the first
                        ' thread. On every other thread the field starts as Nothing.
                        s_WindowBeingCreated = New Global.System.Collections.Hashtable()
                    End If
                    ' The key for T is added before New T() runs so that the constructor check
                    ' above can see it while the window's constructor is still executing.
                    ' ContainsKey has just ruled out a duplicate, so Add cannot fail on an
                    ' existing key. The stored value is Nothing, because only the presence of the
                    ' key is ever tested.
                    s_WindowBeingCreated.Add(GetType(T), Nothing)
                    ' If the window's constructor throws, the exception propagates out of the
                    ' property getter before the assignment back to the field. That field
                    ' therefore keeps its previous value, Nothing.
                    Try
                        ' WPF requires an STA thread to construct a Window, so a read from an MTA
                        ' thread fails inside this call. The Finally below still removes the key,
                        ' and the field stays Nothing.
                        Return New T()
                    Finally
                        ' Removing the key on both success and failure keeps the table in step
                        ' with the call stack. Without it, one failed constructor would leave the
                        ' type marked as in progress. Every later read of that property on this
                        ' thread would then throw the constructor-access
                        ' InvalidOperationException.
                        s_WindowBeingCreated.Remove(GetType(T))
                    End Try
                Else
                    ' The only test is for Nothing, so a window the user has already closed comes
                    ' back here unchanged. WPF refuses Show or ShowDialog on a closed Window with
                    ' InvalidOperationException, so callers that reopen a window clear the
                    ' property first.
                    Return instance
                End If
            End Function

            ''' <summary>
            ''' The parameter is ByRef so the assignment clears the caller's backing field itself
            ''' rather than a copy of the reference. It only drops that reference and never calls
            ''' Close, so a window that is showing stays open, and any other variable holding it
            ''' still points at the same object.
            ''' </summary>
            <Global.System.Diagnostics.DebuggerHidden()> _
            Private Sub Dispose__Instance__(Of T As Global.System.Windows.Window)(ByRef instance As T)
                ' Because Create__Instance__ tests only for Nothing, this assignment is what makes
                ' the next getter read construct a new window.
                instance = Nothing
            End Sub

            ''' <summary>
            ''' ThreadSafeObjectProvider(Of MyWindows) requires a public parameterless constructor,
            ''' so this constructor has to stay Public. EditorBrowsable Never keeps it out of
            ''' completion lists.
            ''' </summary>
            <Global.System.Diagnostics.DebuggerHidden()> _
            <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)> _
            Public Sub New()
                ' No window field is touched here. Each starts as Nothing and is filled only when
                ' its property is first read.
                MyBase.New()
            End Sub

            ''' <summary>
            ''' ThreadStatic gives each thread its own table, so a window being created on one
            ''' thread cannot trip the constructor guard on another. Every thread starts with
            ''' Nothing here until its first creation.
            ''' </summary>
            <Global.System.ThreadStatic()> _
            Private Shared s_WindowBeingCreated As Global.System.Collections.Hashtable
            ''' <summary>
            ''' This and the next three members only forward to the base behaviour. EditorBrowsable
            ''' Never hides them from completion lists, so typing My.Windows offers just the window
            ''' properties.
            ''' </summary>
            <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)> _
            Public Overrides Function Equals(ByVal o As Object) As Boolean
                ' Object.Equals compares references, so two MyWindows objects are equal only when
                ' they are the same instance.
                Return MyBase.Equals(o)
            End Function
            ''' <summary>
            ''' GetHashCode is hidden the same way and keeps Object's reference-based hash, which
            ''' stays consistent with Equals above.
            ''' </summary>
            <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)> _
            Public Overrides Function GetHashCode() As Integer
                Return MyBase.GetHashCode
            End Function
            ''' <summary>
            ''' Overloads shadows Object.GetType for code that can see this Friend member. It still
            ''' returns GetType(MyWindows), which is the same Type the inherited method would give.
            ''' </summary>
            <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)> _
            Friend Overloads Function [GetType]() As Global.System.Type
                ' GetType(MyWindows) here is the language operator, not a call to this bracketed
                ' method, so it yields the Type object without recursing.
                Return GetType(MyWindows)
            End Function
            ''' <summary>
            ''' ToString is hidden too. Object.ToString returns the full type name, which for this
            ''' class includes the enclosing MyWpfExtension module.
            ''' </summary>
            <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)> _
            Public Overrides Function ToString() As String
                Return MyBase.ToString
            End Function

            ''' <summary>
            ''' The backing field is Public and hidden from IntelliSense. Reading it directly skips
            ''' the lazy creation in the property and can give Nothing. Every window below repeats
            ''' this same field-and-property pair, and what is said here about AboutWindow applies
            ''' to each of them.
            ''' </summary>
            <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)> _
            Public m_AboutWindow As AboutWindow

            ''' <summary>
            ''' The first read creates the window with its parameterless constructor and caches it
            ''' in m_AboutWindow. Later reads through the same MyWindows object return that same
            ''' window until the property is set to Nothing.
            ''' </summary>
            Public Property AboutWindow() As AboutWindow
                Get
                    ' The result is written back to the field; without this assignment every read
                    ' would construct a brand-new window.
                    m_AboutWindow = Create__Instance__(m_AboutWindow)
                    Return m_AboutWindow
                End Get
                Set
                    ' Assigning the value the field already holds returns without doing anything.
                    ' This includes assigning Nothing to a property that has already been cleared.
                    If value Is m_AboutWindow Then Return
                    ' Apart from the current value, Nothing is the only value accepted. Any other
                    ' window instance throws ArgumentException, so a window built elsewhere cannot
                    ' be swapped in through this property.
                    If value IsNot Nothing Then
                        ' A statement such as My.Windows.AboutWindow = New AboutWindow() lands
                        ' here. The new object is neither the cached one nor Nothing, so it is
                        ' rejected even though its type matches.
                        Throw New Global.System.ArgumentException("Property can only be set to Nothing")
                    End If
                    ' Clearing goes through Dispose__Instance__, which sets the field to Nothing
                    ' but leaves the window itself open if it is showing.
                    Dispose__Instance__(m_AboutWindow)
                End Set
            End Property
            <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)> _
            Public m_AddLogEntryDialog As AddLogEntryDialog

            ''' <summary>
            ''' After ShowDialog returns, the dialog is closed but m_AddLogEntryDialog still holds
            ''' it. A second read therefore yields that closed object, and a second ShowDialog on it
            ''' throws. Assigning Nothing to this property between uses makes the next read
            ''' construct a fresh dialog.
            ''' </summary>
            Public Property AddLogEntryDialog() As AddLogEntryDialog
                Get
                    m_AddLogEntryDialog = Create__Instance__(m_AddLogEntryDialog)
                    Return m_AddLogEntryDialog
                End Get
                Set
                    If value Is m_AddLogEntryDialog Then Return
                    If value IsNot Nothing Then
                        Throw New Global.System.ArgumentException("Property can only be set to Nothing")
                    End If
                    Dispose__Instance__(m_AddLogEntryDialog)
                End Set
            End Property
            <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)> _
            Public m_AddressableEStopPopOut As AddressableEStopPopOut

            Public Property AddressableEStopPopOut() As AddressableEStopPopOut
                Get
                    ' The field is Public, so code can store any AddressableEStopPopOut in
                    ' m_AddressableEStopPopOut directly without passing the setter's check. This
                    ' getter then hands that stored object back as if it had created it.
                    m_AddressableEStopPopOut = Create__Instance__(m_AddressableEStopPopOut)
                    Return m_AddressableEStopPopOut
                End Get
                Set
                    If value Is m_AddressableEStopPopOut Then Return
                    If value IsNot Nothing Then
                        Throw New Global.System.ArgumentException("Property can only be set to Nothing")
                    End If
                    Dispose__Instance__(m_AddressableEStopPopOut)
                End Set
            End Property
            <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)> _
            Public m_AreYouSureDialog As AreYouSureDialog

            Public Property AreYouSureDialog() As AreYouSureDialog
                Get
                    m_AreYouSureDialog = Create__Instance__(m_AreYouSureDialog)
                    Return m_AreYouSureDialog
                End Get
                Set
                    If value Is m_AreYouSureDialog Then Return
                    If value IsNot Nothing Then
                        Throw New Global.System.ArgumentException("Property can only be set to Nothing")
                    End If
                    ' Clearing while the dialog is still open leaves it on screen. The next read
                    ' then constructs a second instance, so two AreYouSureDialog windows can exist
                    ' at once, and only the newer one is reachable through this property.
                    Dispose__Instance__(m_AreYouSureDialog)
                End Set
            End Property
            <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)> _
            Public m_CommandsHelpWindow As CommandsHelpWindow

            ''' <summary>
            ''' A WPF window can be used only on the thread that created it. If this cached window
            ''' is reached from code on another thread, calls into it throw
            ''' InvalidOperationException, even though the getter itself returns it without
            ''' complaint.
            ''' </summary>
            Public Property CommandsHelpWindow() As CommandsHelpWindow
                Get
                    m_CommandsHelpWindow = Create__Instance__(m_CommandsHelpWindow)
                    Return m_CommandsHelpWindow
                End Get
                Set
                    If value Is m_CommandsHelpWindow Then Return
                    If value IsNot Nothing Then
                        Throw New Global.System.ArgumentException("Property can only be set to Nothing")
                    End If
                    Dispose__Instance__(m_CommandsHelpWindow)
                End Set
            End Property
            <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)> _
            Public m_CommunicateWithPendantDlg As CommunicateWithPendantDlg

            Public Property CommunicateWithPendantDlg() As CommunicateWithPendantDlg
                Get
                    ' If CommunicateWithPendantDlg's constructor reads another property here, say
                    ' LogViewer, the per-thread table briefly holds both keys. LogViewer is then
                    ' built and cached in its own field before this dialog's constructor finishes.
                    m_CommunicateWithPendantDlg = Create__Instance__(m_CommunicateWithPendantDlg)
                    Return m_CommunicateWithPendantDlg
                End Get
                Set
                    If value Is m_CommunicateWithPendantDlg Then Return
                    If value IsNot Nothing Then
                        Throw New Global.System.ArgumentException("Property can only be set to Nothing")
                    End If
                    Dispose__Instance__(m_CommunicateWithPendantDlg)
                End Set
            End Property
            <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)> _
            Public m_ConfigureSpeedLimitedZone As ConfigureSpeedLimitedZone

            ''' <summary>
            ''' Mutual reads fail. Suppose this window's constructor reads a window whose
            ''' constructor in turn reads ConfigureSpeedLimitedZone: the inner read finds this
            ''' type's key and throws. Unless a constructor catches that exception, it unwinds both
            ''' constructions, each Finally removes its key, and both fields stay Nothing.
            ''' </summary>
            Public Property ConfigureSpeedLimitedZone() As ConfigureSpeedLimitedZone
                Get
                    m_ConfigureSpeedLimitedZone = Create__Instance__(m_ConfigureSpeedLimitedZone)
                    Return m_ConfigureSpeedLimitedZone
                End Get
                Set
                    If value Is m_ConfigureSpeedLimitedZone Then Return
                    If value IsNot Nothing Then
                        Throw New Global.System.ArgumentException("Property can only be set to Nothing")
                    End If
                    Dispose__Instance__(m_ConfigureSpeedLimitedZone)
                End Set
            End Property
            <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)> _
            Public m_ControlDevicesPopOut As ControlDevicesPopOut

            ''' <summary>
            ''' Reading this property to test whether the pop-out exists would construct one.
            ''' Checking m_ControlDevicesPopOut IsNot Nothing answers that question without side
            ''' effects.
            ''' </summary>
            Public Property ControlDevicesPopOut() As ControlDevicesPopOut
                Get
                    m_ControlDevicesPopOut = Create__Instance__(m_ControlDevicesPopOut)
                    Return m_ControlDevicesPopOut
                End Get
                Set
                    If value Is m_ControlDevicesPopOut Then Return
                    If value IsNot Nothing Then
                        Throw New Global.System.ArgumentException("Property can only be set to Nothing")
                    End If
                    Dispose__Instance__(m_ControlDevicesPopOut)
                End Set
            End Property
            <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)> _
            Public m_CreateAccountPopup As CreateAccountPopup

            ''' <summary>
            ''' Clearing and then re-reading gives a window built from scratch by its constructor.
            ''' Nothing from the previous instance carries over, because that instance is simply
            ''' dropped from the field.
            ''' </summary>
            Public Property CreateAccountPopup() As CreateAccountPopup
                Get
                    m_CreateAccountPopup = Create__Instance__(m_CreateAccountPopup)
                    Return m_CreateAccountPopup
                End Get
                Set
                    If value Is m_CreateAccountPopup Then Return
                    If value IsNot Nothing Then
                        Throw New Global.System.ArgumentException("Property can only be set to Nothing")
                    End If
                    Dispose__Instance__(m_CreateAccountPopup)
                End Set
            End Property
            <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)> _
            Public m_CreateMotorGroupDialog As CreateMotorGroupDialog

            Public Property CreateMotorGroupDialog() As CreateMotorGroupDialog
                Get
                    m_CreateMotorGroupDialog = Create__Instance__(m_CreateMotorGroupDialog)
                    Return m_CreateMotorGroupDialog
                End Get
                Set
                    If value Is m_CreateMotorGroupDialog Then Return
                    If value IsNot Nothing Then
                        Throw New Global.System.ArgumentException("Property can only be set to Nothing")
                    End If
                    ' The setter never closes the window. To both close and forget it, call Close
                    ' on the current instance first and assign Nothing afterwards. Reading the
                    ' property after it has been cleared would build a new window just to close
                    ' it.
                    Dispose__Instance__(m_CreateMotorGroupDialog)
                End Set
            End Property
            <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)> _
            Public m_EditUserWindow As EditUserWindow

            Public Property EditUserWindow() As EditUserWindow
                Get
                    ' T is inferred from the declared type of m_EditUserWindow. The key placed in
                    ' the in-progress table is therefore GetType(EditUserWindow), whatever runtime
                    ' type an instance already in the field may have.
                    m_EditUserWindow = Create__Instance__(m_EditUserWindow)
                    Return m_EditUserWindow
                End Get
                Set
                    If value Is m_EditUserWindow Then Return
                    If value IsNot Nothing Then
                        Throw New Global.System.ArgumentException("Property can only be set to Nothing")
                    End If
                    Dispose__Instance__(m_EditUserWindow)
                End Set
            End Property
            <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)> _
            Public m_ExpanderTest As ExpanderTest

            ''' <summary>
            ''' Nothing is built when MyWindows is created. An exception from ExpanderTest's
            ''' constructor therefore first appears, and surfaces, at the point where this property
            ''' is read.
            ''' </summary>
            Public Property ExpanderTest() As ExpanderTest
                Get
                    m_ExpanderTest = Create__Instance__(m_ExpanderTest)
                    Return m_ExpanderTest
                End Get
                Set
                    If value Is m_ExpanderTest Then Return
                    If value IsNot Nothing Then
                        Throw New Global.System.ArgumentException("Property can only be set to Nothing")
                    End If
                    Dispose__Instance__(m_ExpanderTest)
                End Set
            End Property
            <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)> _
            Public m_JumpToCueDialog As JumpToCueDialog

            ''' <summary>
            ''' The dialog comes back with no Owner set, because nothing on this path assigns one. A
            ''' caller wanting it tied to another window sets Owner before showing it.
            ''' </summary>
            Public Property JumpToCueDialog() As JumpToCueDialog
                Get
                    m_JumpToCueDialog = Create__Instance__(m_JumpToCueDialog)
                    Return m_JumpToCueDialog
                End Get
                Set
                    If value Is m_JumpToCueDialog Then Return
                    If value IsNot Nothing Then
                        Throw New Global.System.ArgumentException("Property can only be set to Nothing")
                    End If
                    Dispose__Instance__(m_JumpToCueDialog)
                End Set
            End Property
            <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)> _
            Public m_LoadingWindow As LoadingWindow

            ''' <summary>
            ''' Hide, unlike Close, leaves the cached window reusable. A LoadingWindow that was
            ''' hidden can be shown again through this same property without clearing it.
            ''' </summary>
            Public Property LoadingWindow() As LoadingWindow
                Get
                    m_LoadingWindow = Create__Instance__(m_LoadingWindow)
                    Return m_LoadingWindow
                End Get
                Set
                    If value Is m_LoadingWindow Then Return
                    If value IsNot Nothing Then
                        Throw New Global.System.ArgumentException("Property can only be set to Nothing")
                    End If
                    Dispose__Instance__(m_LoadingWindow)
                End Set
            End Property
            <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)> _
            Public m_LoginPopup As LoginPopup

            ''' <summary>
            ''' Every read returns the same object until it is cleared. Event handlers attached on
            ''' each read therefore pile up on that one window and run once per attachment.
            ''' </summary>
            Public Property LoginPopup() As LoginPopup
                Get
                    m_LoginPopup = Create__Instance__(m_LoginPopup)
                    Return m_LoginPopup
                End Get
                Set
                    If value Is m_LoginPopup Then Return
                    If value IsNot Nothing Then
                        Throw New Global.System.ArgumentException("Property can only be set to Nothing")
                    End If
                    Dispose__Instance__(m_LoginPopup)
                End Set
            End Property
            <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)> _
            Public m_LogoutPopup As LogoutPopup

            ''' <summary>
            ''' While m_LogoutPopup holds the window, this MyWindows object keeps it reachable. A
            ''' closed LogoutPopup is not collected until the field is cleared through the setter.
            ''' </summary>
            Public Property LogoutPopup() As LogoutPopup
                Get
                    m_LogoutPopup = Create__Instance__(m_LogoutPopup)
                    Return m_LogoutPopup
                End Get
                Set
                    If value Is m_LogoutPopup Then Return
                    If value IsNot Nothing Then
                        Throw New Global.System.ArgumentException("Property can only be set to Nothing")
                    End If
                    Dispose__Instance__(m_LogoutPopup)
                End Set
            End Property
            <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)> _
            Public m_LogViewer As LogViewer

            ''' <summary>
            ''' Only reads made while LogViewer's constructor is still running throw. Once the
            ''' constructor returns, the Finally has removed the key, so LogViewer's own event
            ''' handlers can later read this property and get the cached window normally.
            ''' </summary>
            Public Property LogViewer() As LogViewer
                Get
                    m_LogViewer = Create__Instance__(m_LogViewer)
                    Return m_LogViewer
                End Get
                Set
                    If value Is m_LogViewer Then Return
                    If value IsNot Nothing Then
                        Throw New Global.System.ArgumentException("Property can only be set to Nothing")
                    End If
                    Dispose__Instance__(m_LogViewer)
                End Set
            End Property
            <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)> _
            Public m_MainWindow As MainWindow

            ''' <summary>
            ''' This getter does not look for a main window the application may already have; when
            ''' m_MainWindow is Nothing it constructs another. When an Application object exists,
            ''' WPF makes the first Window created in the AppDomain its MainWindow, so if this read
            ''' creates the first window, that window takes the role.
            ''' </summary>
            Public Property MainWindow() As MainWindow
                Get
                    m_MainWindow = Create__Instance__(m_MainWindow)
                    Return m_MainWindow
                End Get
                Set
                    If value Is m_MainWindow Then Return
                    If value IsNot Nothing Then
                        Throw New Global.System.ArgumentException("Property can only be set to Nothing")
                    End If
                    Dispose__Instance__(m_MainWindow)
                End Set
            End Property
            <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)> _
            Public m_MotorFirmwareUpgradeNoticeDialog As MotorFirmwareUpgradeNoticeDialog

            ''' <summary>
            ''' While the dialog is open under ShowDialog, code on the same thread that reads this
            ''' property gets the open dialog itself. The getter stored it in the field before it
            ''' could be shown.
            ''' </summary>
            Public Property MotorFirmwareUpgradeNoticeDialog() As MotorFirmwareUpgradeNoticeDialog
                Get
                    m_MotorFirmwareUpgradeNoticeDialog = Create__Instance__(m_MotorFirmwareUpgradeNoticeDialog)
                    Return m_MotorFirmwareUpgradeNoticeDialog
                End Get
                Set
                    If value Is m_MotorFirmwareUpgradeNoticeDialog Then Return
                    If value IsNot Nothing Then
                        Throw New Global.System.ArgumentException("Property can only be set to Nothing")
                    End If
                    Dispose__Instance__(m_MotorFirmwareUpgradeNoticeDialog)
                End Set
            End Property
            <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)> _
            Public m_MovementEditorWindow As MovementEditorWindow

            ''' <summary>
            ''' Evaluating this property in a debugger watch or tooltip runs the getter. Merely
            ''' inspecting it while m_MovementEditorWindow is Nothing therefore constructs and
            ''' caches a window.
            ''' </summary>
            Public Property MovementEditorWindow() As MovementEditorWindow
                Get
                    m_MovementEditorWindow = Create__Instance__(m_MovementEditorWindow)
                    Return m_MovementEditorWindow
                End Get
                Set
                    If value Is m_MovementEditorWindow Then Return
                    If value IsNot Nothing Then
                        Throw New Global.System.ArgumentException("Property can only be set to Nothing")
                    End If
                    Dispose__Instance__(m_MovementEditorWindow)
                End Set
            End Property
            <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)> _
            Public m_OpenSoundControlDialog As OpenSoundControlDialog

            ''' <summary>
            ''' The getter only constructs. The dialog does not appear until the caller calls Show
            ''' or ShowDialog on the returned object.
            ''' </summary>
            Public Property OpenSoundControlDialog() As OpenSoundControlDialog
                Get
                    m_OpenSoundControlDialog = Create__Instance__(m_OpenSoundControlDialog)
                    Return m_OpenSoundControlDialog
                End Get
                Set
                    If value Is m_OpenSoundControlDialog Then Return
                    If value IsNot Nothing Then
                        Throw New Global.System.ArgumentException("Property can only be set to Nothing")
                    End If
                    Dispose__Instance__(m_OpenSoundControlDialog)
                End Set
            End Property
            <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)> _
            Public m_OSCResponseDialog As OSCResponseDialog

            ''' <summary>
            ''' No handler in this class listens for the window's Closed event. Closing the dialog
            ''' leaves m_OSCResponseDialog unchanged until code assigns Nothing.
            ''' </summary>
            Public Property OSCResponseDialog() As OSCResponseDialog
                Get
                    m_OSCResponseDialog = Create__Instance__(m_OSCResponseDialog)
                    Return m_OSCResponseDialog
                End Get
                Set
                    If value Is m_OSCResponseDialog Then Return
                    If value IsNot Nothing Then
                        Throw New Global.System.ArgumentException("Property can only be set to Nothing")
                    End If
                    Dispose__Instance__(m_OSCResponseDialog)
                End Set
            End Property
            <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)> _
            Public m_PlaybacksWindow As PlaybacksWindow

            ''' <summary>
            ''' Trace: x = PlaybacksWindow returns window A, then PlaybacksWindow = Nothing clears
            ''' the field, and y = PlaybacksWindow builds window B. Afterwards x still refers to A,
            ''' and x Is y is False.
            ''' </summary>
            Public Property PlaybacksWindow() As PlaybacksWindow
                Get
                    m_PlaybacksWindow = Create__Instance__(m_PlaybacksWindow)
                    Return m_PlaybacksWindow
                End Get
                Set
                    If value Is m_PlaybacksWindow Then Return
                    If value IsNot Nothing Then
                        Throw New Global.System.ArgumentException("Property can only be set to Nothing")
                    End If
                    Dispose__Instance__(m_PlaybacksWindow)
                End Set
            End Property
            <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)> _
            Public m_PosiStageNetDialog As PosiStageNetDialog

            Public Property PosiStageNetDialog() As PosiStageNetDialog
                Get
                    ' If the constructor throws, the field keeps Nothing, so each later read runs
                    ' the constructor again. A dialog whose construction keeps failing fails on
                    ' every read, not just once.
                    m_PosiStageNetDialog = Create__Instance__(m_PosiStageNetDialog)
                    Return m_PosiStageNetDialog
                End Get
                Set
                    If value Is m_PosiStageNetDialog Then Return
                    If value IsNot Nothing Then
                        Throw New Global.System.ArgumentException("Property can only be set to Nothing")
                    End If
                    Dispose__Instance__(m_PosiStageNetDialog)
                End Set
            End Property
            <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)> _
            Public m_PropertyEditorWindow As PropertyEditorWindow

            ''' <summary>
            ''' The in-progress table is Shared and per thread, not per MyWindows object. While one
            ''' MyWindows object is constructing a PropertyEditorWindow, a read of this property
            ''' through any other MyWindows object on the same thread also throws.
            ''' </summary>
            Public Property PropertyEditorWindow() As PropertyEditorWindow
                Get
                    m_PropertyEditorWindow = Create__Instance__(m_PropertyEditorWindow)
                    Return m_PropertyEditorWindow
                End Get
                Set
                    If value Is m_PropertyEditorWindow Then Return
                    If value IsNot Nothing Then
                        Throw New Global.System.ArgumentException("Property can only be set to Nothing")
                    End If
                    Dispose__Instance__(m_PropertyEditorWindow)
                End Set
            End Property
            <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)> _
            Public m_RoleManagmentWindow As RoleManagmentWindow

            Public Property RoleManagmentWindow() As RoleManagmentWindow
                Get
                    m_RoleManagmentWindow = Create__Instance__(m_RoleManagmentWindow)
                    Return m_RoleManagmentWindow
                End Get
                Set
                    ' Is compares references, so the early return fires only for the exact object
                    ' in the field. Any other RoleManagmentWindow falls through to the
                    ' ArgumentException.
                    If value Is m_RoleManagmentWindow Then Return
                    If value IsNot Nothing Then
                        Throw New Global.System.ArgumentException("Property can only be set to Nothing")
                    End If
                    Dispose__Instance__(m_RoleManagmentWindow)
                End Set
            End Property
            <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)> _
            Public m_SaveandExitDialog As SaveandExitDialog

            Public Property SaveandExitDialog() As SaveandExitDialog
                Get
                    ' This getter never returns Nothing. It either returns the cached or a new
                    ' window, or the exception from Create__Instance__ propagates.
                    m_SaveandExitDialog = Create__Instance__(m_SaveandExitDialog)
                    Return m_SaveandExitDialog
                End Get
                Set
                    If value Is m_SaveandExitDialog Then Return
                    If value IsNot Nothing Then
                        Throw New Global.System.ArgumentException("Property can only be set to Nothing")
                    End If
                    Dispose__Instance__(m_SaveandExitDialog)
                End Set
            End Property
            <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)> _
            Public m_SaveChangesDialog As SaveChangesDialog

            Public Property SaveChangesDialog() As SaveChangesDialog
                Get
                    m_SaveChangesDialog = Create__Instance__(m_SaveChangesDialog)
                    Return m_SaveChangesDialog
                End Get
                Set
                    ' The Is test runs before the Nothing test, so My.Windows.SaveChangesDialog =
                    ' My.Windows.SaveChangesDialog is accepted silently. The right-hand getter
                    ' runs first and may create the window, and the setter then sees that same
                    ' object and returns.
                    If value Is m_SaveChangesDialog Then Return
                    If value IsNot Nothing Then
                        Throw New Global.System.ArgumentException("Property can only be set to Nothing")
                    End If
                    Dispose__Instance__(m_SaveChangesDialog)
                End Set
            End Property
            <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)> _
            Public m_ShowstopperGroupNodeEditor As ShowstopperGroupNodeEditor

            Public Property ShowstopperGroupNodeEditor() As ShowstopperGroupNodeEditor
                Get
                    ' Create__Instance__ is Shared and receives the field's value ByVal, so it
                    ' cannot store into the field. This assignment is the only write to
                    ' m_ShowstopperGroupNodeEditor on the creation path.
                    m_ShowstopperGroupNodeEditor = Create__Instance__(m_ShowstopperGroupNodeEditor)
                    Return m_ShowstopperGroupNodeEditor
                End Get
                Set
                    If value Is m_ShowstopperGroupNodeEditor Then Return
                    If value IsNot Nothing Then
                        Throw New Global.System.ArgumentException("Property can only be set to Nothing")
                    End If
                    Dispose__Instance__(m_ShowstopperGroupNodeEditor)
                End Set
            End Property
            <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)> _
            Public m_ShowstopperNodeEditor As ShowstopperNodeEditor

            Public Property ShowstopperNodeEditor() As ShowstopperNodeEditor
                Get
                    m_ShowstopperNodeEditor = Create__Instance__(m_ShowstopperNodeEditor)
                    Return m_ShowstopperNodeEditor
                End Get
                Set
                    If value Is m_ShowstopperNodeEditor Then Return
                    If value IsNot Nothing Then
                        Throw New Global.System.ArgumentException("Property can only be set to Nothing")
                    End If
                    ' The field, not the property, is passed ByRef. Visual Basic passes a property
                    ' ByRef through a temporary and writes it back via the setter, which would
                    ' route this clearing through the setter a second time.
                    Dispose__Instance__(m_ShowstopperNodeEditor)
                End Set
            End Property
            <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)> _
            Public m_SpikemarkOptionsDialog As SpikemarkOptionsDialog

            ''' <summary>
            ''' Because Create__Instance__ and Dispose__Instance__ are DebuggerHidden, stepping into
            ''' this getter skips their bodies. A breakpoint in SpikemarkOptionsDialog's constructor
            ''' still stops when New T() runs it.
            ''' </summary>
            Public Property SpikemarkOptionsDialog() As SpikemarkOptionsDialog
                Get
                    m_SpikemarkOptionsDialog = Create__Instance__(m_SpikemarkOptionsDialog)
                    Return m_SpikemarkOptionsDialog
                End Get
                Set
                    If value Is m_SpikemarkOptionsDialog Then Return
                    If value IsNot Nothing Then
                        Throw New Global.System.ArgumentException("Property can only be set to Nothing")
                    End If
                    Dispose__Instance__(m_SpikemarkOptionsDialog)
                End Set
            End Property
            <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)> _
            Public m_StageEditorDialog As StageEditorDialog

            ''' <summary>
            ''' Only the key for StageEditorDialog matters to this read. The table may hold other
            ''' types' keys while an outer constructor is running, and this read still succeeds.
            ''' </summary>
            Public Property StageEditorDialog() As StageEditorDialog
                Get
                    m_StageEditorDialog = Create__Instance__(m_StageEditorDialog)
                    Return m_StageEditorDialog
                End Get
                Set
                    If value Is m_StageEditorDialog Then Return
                    If value IsNot Nothing Then
                        Throw New Global.System.ArgumentException("Property can only be set to Nothing")
                    End If
                    Dispose__Instance__(m_StageEditorDialog)
                End Set
            End Property
            <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)> _
            Public m_StageModelViewer As StageModelViewer

            Public Property StageModelViewer() As StageModelViewer
                Get
                    m_StageModelViewer = Create__Instance__(m_StageModelViewer)
                    Return m_StageModelViewer
                End Get
                Set
                    If value Is m_StageModelViewer Then Return
                    If value IsNot Nothing Then
                        Throw New Global.System.ArgumentException("Property can only be set to Nothing")
                    End If
                    Dispose__Instance__(m_StageModelViewer)
                End Set
            End Property
            <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)> _
            Public m_StageModelViewerNew As StageModelViewerNew

            ''' <summary>
            ''' StageModelViewerNew is a separate type from StageModelViewer, with its own field and
            ''' its own table key. Either window's constructor may read the other's property without
            ''' tripping the guard, as long as the reads do not loop back.
            ''' </summary>
            Public Property StageModelViewerNew() As StageModelViewerNew
                Get
                    m_StageModelViewerNew = Create__Instance__(m_StageModelViewerNew)
                    Return m_StageModelViewerNew
                End Get
                Set
                    If value Is m_StageModelViewerNew Then Return
                    If value IsNot Nothing Then
                        Throw New Global.System.ArgumentException("Property can only be set to Nothing")
                    End If
                    Dispose__Instance__(m_StageModelViewerNew)
                End Set
            End Property
            <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)> _
            Public m_TagWindow As TagWindow

            ''' <summary>
            ''' Calling Show again on the returned TagWindow while it is visible does not open a
            ''' second window, since every read hands back this one cached instance.
            ''' </summary>
            Public Property TagWindow() As TagWindow
                Get
                    m_TagWindow = Create__Instance__(m_TagWindow)
                    Return m_TagWindow
                End Get
                Set
                    If value Is m_TagWindow Then Return
                    If value IsNot Nothing Then
                        Throw New Global.System.ArgumentException("Property can only be set to Nothing")
                    End If
                    Dispose__Instance__(m_TagWindow)
                End Set
            End Property
            <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)> _
            Public m_TestWindow As TestWindow

            Public Property TestWindow() As TestWindow
                Get
                    ' An InvalidOperationException from this getter can come from the constructor
                    ' guard or from TestWindow's own constructor. The guard's message is the one
                    ' that mentions My.Windows and the Window constructor.
                    m_TestWindow = Create__Instance__(m_TestWindow)
                    Return m_TestWindow
                End Get
                Set
                    If value Is m_TestWindow Then Return
                    If value IsNot Nothing Then
                        Throw New Global.System.ArgumentException("Property can only be set to Nothing")
                    End If
                    Dispose__Instance__(m_TestWindow)
                End Set
            End Property
            <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)> _
            Public m_TriggerToolboxWindow As TriggerToolboxWindow

            Public Property TriggerToolboxWindow() As TriggerToolboxWindow
                Get
                    ' Once a TriggerToolboxWindow exists, this assignment writes the same
                    ' reference back to the field. After the first read, the getter's cost is a
                    ' single Nothing test.
                    m_TriggerToolboxWindow = Create__Instance__(m_TriggerToolboxWindow)
                    Return m_TriggerToolboxWindow
                End Get
                Set
                    If value Is m_TriggerToolboxWindow Then Return
                    If value IsNot Nothing Then
                        Throw New Global.System.ArgumentException("Property can only be set to Nothing")
                    End If
                    Dispose__Instance__(m_TriggerToolboxWindow)
                End Set
            End Property
            <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)> _
            Public m_UDPShowControlDialog As UDPShowControlDialog

            Public Property UDPShowControlDialog() As UDPShowControlDialog
                Get
                    m_UDPShowControlDialog = Create__Instance__(m_UDPShowControlDialog)
                    Return m_UDPShowControlDialog
                End Get
                Set
                    If value Is m_UDPShowControlDialog Then Return
                    If value IsNot Nothing Then
                        ' A different UDPShowControlDialog throws before Dispose__Instance__ runs,
                        ' so the cached dialog survives the failed assignment untouched.
                        Throw New Global.System.ArgumentException("Property can only be set to Nothing")
                    End If
                    Dispose__Instance__(m_UDPShowControlDialog)
                End Set
            End Property
            <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)> _
            Public m_UpdatePendantFirmware As UpdatePendantFirmware

            Public Property UpdatePendantFirmware() As UpdatePendantFirmware
                Get
                    m_UpdatePendantFirmware = Create__Instance__(m_UpdatePendantFirmware)
                    Return m_UpdatePendantFirmware
                End Get
                Set
                    If value Is m_UpdatePendantFirmware Then Return
                    If value IsNot Nothing Then
                        Throw New Global.System.ArgumentException("Property can only be set to Nothing")
                    End If
                    ' Assigning Nothing only drops this reference. An open dialog keeps running
                    ' its own code and event handlers, and nothing here disposes it.
                    Dispose__Instance__(m_UpdatePendantFirmware)
                End Set
            End Property
            <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)> _
            Public m_UserManagementWindow As UserManagementWindow

            Public Property UserManagementWindow() As UserManagementWindow
                Get
                    m_UserManagementWindow = Create__Instance__(m_UserManagementWindow)
                    Return m_UserManagementWindow
                End Get
                Set
                    ' Writing this property from code inside UserManagementWindow's constructor is
                    ' allowed, unlike reading it. The setter never consults the in-progress table,
                    ' and with the field still Nothing, assigning Nothing returns at once.
                    If value Is m_UserManagementWindow Then Return
                    If value IsNot Nothing Then
                        Throw New Global.System.ArgumentException("Property can only be set to Nothing")
                    End If
                    Dispose__Instance__(m_UserManagementWindow)
                End Set
            End Property
            <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)> _
            Public m_WatchoutDialog As WatchoutDialog

            ''' <summary>
            ''' Adding a window means copying this field-and-property pair with the new type in
            ''' every place. Since T is inferred from the field, a field declared with the wrong
            ''' type would key and construct that wrong type.
            ''' </summary>
            Public Property WatchoutDialog() As WatchoutDialog
                Get
                    m_WatchoutDialog = Create__Instance__(m_WatchoutDialog)
                    Return m_WatchoutDialog
                End Get
                Set
                    If value Is m_WatchoutDialog Then Return
                    If value IsNot Nothing Then
                        Throw New Global.System.ArgumentException("Property can only be set to Nothing")
                    End If
                    Dispose__Instance__(m_WatchoutDialog)
                End Set
            End Property

        End Class

    End Module
End Namespace

#End If
