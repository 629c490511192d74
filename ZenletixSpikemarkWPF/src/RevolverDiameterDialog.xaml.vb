' Modal dialog that collects a revolver diameter as raw text and an encoder pulse choice. After
' the dialog closes with DialogResult True, the caller reads Diameter and Is10KPPR.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls

''' <summary>
''' Interaction logic for RevolverDiameterDialog.xaml
''' </summary>
Public Class RevolverDiameterDialog
    Public Sub New(isV2 As Boolean)

        ' This call is required by the designer.
        InitializeComponent()

        Me.IsV2 = isV2
        DataContext = Me

        ' Without V2 the encoder choice is hidden from view and Is10KPPR starts as True.
        If Not isV2 Then
            EncoderRadios.Visibility = Windows.Visibility.Collapsed
            PPRLabel.Visibility = Windows.Visibility.Hidden
            Is10KPPR = True
        End If

    End Sub

    Public Property IsV2 As Boolean
    Public Property Diameter As String
    Public Property Is10KPPR As Boolean

    Private Sub BtnOk_OnClick(sender As Object, e As RoutedEventArgs)
        Diameter = txtDiameter.Text
        ' Nullable Value throws if the radio's IsChecked holds no value.
        Is10KPPR = TenKppr.IsChecked.Value
        DialogResult = True
        Close()
    End Sub

    Private Sub RevolverDiameterDialog_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        txtDiameter.Focus()
    End Sub
End Class
