#Region "Imports"

Imports System.Windows
Imports System.Windows.Controls

#End Region

Namespace Controls
''' <summary>Interaction logic for ShowDevicesStatusPanel.xaml</summary>
Partial Public Class ShowDevicesStatusPanel
    Inherits UserControl

#Region "Constructor"

    ''' <summary>
    ''' Only loads the XAML, which holds the named device and emergency-stop panels.
    ''' </summary>
    Public Sub New()
        ' This call is required by the Windows Form Designer.
        Me.InitializeComponent()
    End Sub

#End Region ' Constructor
End Class
End Namespace ' Zenletix.SpikemarkWPF.Controls
