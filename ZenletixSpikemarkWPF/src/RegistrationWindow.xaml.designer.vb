Option Strict On
Option Explicit On


'''<summary>
'''RegistrationWindow
'''</summary>
<Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>  _
Partial Public Class RegistrationWindow
    Inherits System.Windows.Window
    Implements System.Windows.Markup.IComponentConnector
    
    '''<summary>
    '''btnRegister Name Field
    '''</summary>
    Friend WithEvents btnRegister As System.Windows.Controls.Button
    
    '''<summary>
    '''btnDemo Name Field
    '''</summary>
    Friend WithEvents btnDemo As System.Windows.Controls.Button
    
    '''<summary>
    '''txtUser Name Field
    '''</summary>
    Friend WithEvents txtUser As System.Windows.Controls.TextBox
    
    '''<summary>
    '''txtPassword Name Field
    '''</summary>
    Friend WithEvents txtPassword As System.Windows.Controls.TextBox
    
    Private _contentLoaded As Boolean
    
    '''<summary>
    '''InitializeComponent
    '''</summary>
    <System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("PresentationBuildTasks", "4.0.0.0")>  _
    Public Sub InitializeComponent() Implements System.Windows.Markup.IComponentConnector.InitializeComponent
        If _contentLoaded Then
            Return
        End If
        _contentLoaded = true
        Dim resourceLocater As System.Uri = New System.Uri("/SpikeMark;component/registrationwindow.xaml", System.UriKind.Relative)
        
        System.Windows.Application.LoadComponent(Me, resourceLocater)
    End Sub
    
    <System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("PresentationBuildTasks", "4.0.0.0"),  _
     System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Never),  _
     System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Design", "CA1033:InterfaceMethodsShouldBeCallableByChildTypes"),  _
     System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Maintainability", "CA1502:AvoidExcessiveComplexity"),  _
     System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1800:DoNotCastUnnecessarily")>  _
    Public Sub Connect(ByVal connectionId As Integer, ByVal target As Object) Implements System.Windows.Markup.IComponentConnector.Connect
        If (connectionId = 1) Then
            Me.btnRegister = CType(target,System.Windows.Controls.Button)
            Return
        End If
        If (connectionId = 2) Then
            Me.btnDemo = CType(target,System.Windows.Controls.Button)
            Return
        End If
        If (connectionId = 3) Then
            Me.txtUser = CType(target,System.Windows.Controls.TextBox)
            AddHandler Me.txtUser.PreviewGotKeyboardFocus, New System.Windows.Input.KeyboardFocusChangedEventHandler(AddressOf Me.txt_GotFocus)
            Return
        End If
        If (connectionId = 4) Then
            Me.txtPassword = CType(target,System.Windows.Controls.TextBox)
            AddHandler Me.txtPassword.PreviewGotKeyboardFocus, New System.Windows.Input.KeyboardFocusChangedEventHandler(AddressOf Me.txt_GotFocus)
            Return
        End If
        Me._contentLoaded = true
    End Sub
End Class
