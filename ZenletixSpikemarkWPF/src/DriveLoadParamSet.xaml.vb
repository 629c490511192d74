' Lists the parameter set XML files found in a DriveParameterSets folder under the current
' directory, shows only EV6 or only non-EV6 sets to match the hardware flag, and loads the chosen
' file into the Drive object. Selecting a set only loads it; the Load button then writes it to the
' drive. The window cannot be closed unless the drive reports idle.
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.IO
Imports System.Windows
Imports System.Windows.Controls
Imports ZENLETIX.SpikemarkCore
Imports ZENLETIX.Logging

''' <summary>
'''     Interaction logic for DriveLoadParamSet.xaml
''' </summary>
Partial Public Class DriveLoadParamSet : Inherits Window
    Private ReadOnly _drive As Drive

    Private ReadOnly _isEV6Hardware As Boolean

    Public Property AvailableParamSets As ObservableCollection(Of String)

    Public Sub New(drive As Drive, isEV6Hardwaer As Boolean)
        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        _isEV6Hardware = isEV6Hardwaer
        AvailableParamSets = New ObservableCollection(Of String)
        ' The list is filled once here and depends only on the EV6 flag, so it must come after
        ' that flag is set.
        FillParamList()
        _drive = drive

        ' The combo box binds to this window for AvailableParamSets while the rest of the window
        ' binds to the drive.
        ParamSetList.DataContext = Me
        DataContext = _drive
    End Sub

    Private Sub DataWindow_Closing(ByVal sender As System.Object, ByVal e As System.ComponentModel.CancelEventArgs)
        'don't close the window while the drive is being worked with
        If Not _drive.IsDriveIdle Then e.Cancel = True
    End Sub

    Private Sub LoadSet_Click(ByVal sender As System.Object, ByVal e As RoutedEventArgs)
        _drive.WriteParamSetToDrive()
    End Sub

    Private Sub FillParamList()
        Try
            Dim paramSetDirPath As String = IO.Path.Combine(My.Computer.FileSystem.CurrentDirectory, "DriveParameterSets")
            If String.IsNullOrEmpty(paramSetDirPath) Then Return

            ' A missing folder makes EnumerateFiles throw; the exception is logged below and the
            ' list stays empty. The ".xml" match is case-sensitive.
            For Each path As String In System.IO.Directory.EnumerateFiles(paramSetDirPath).Where(Function(file As String) IO.Path.GetFileName(file).EndsWith(".xml"))
                ' Display name is the file name up to its first dot with underscores turned into
                ' spaces, e.g. "EV6_High_Speed.xml" becomes "EV6 High Speed".
                Dim setName As String = path.Split("\"c).Last.Split("."c).First.Replace("_", " ")
                If setName.Contains("EV6") And _isEV6Hardware Then
                    AvailableParamSets.Add(setName)
                ElseIf Not setName.Contains("EV6") And Not _isEV6Hardware Then
                    AvailableParamSets.Add(setName)
                End If
            Next path
        Catch ex As Exception
            ActivityLog.LogException(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Builds the file path back from the display name by turning spaces into underscores and
    ''' appending ".xml", then loads that file into the drive.
    ''' </summary>
    Private Sub ParamSetSelectionChanged(sender As Object, e As SelectionChangedEventArgs)
        Try
            Dim comboBox As ComboBox = TryCast(sender, ComboBox)
            If comboBox Is Nothing Then
                Return
            End If

            Dim selectedValue As String = TryCast(comboBox.SelectedValue, String)
            ' SelectedValue is Nothing when the selection is cleared, so nothing is loaded.
            If selectedValue Is Nothing Then
                Return
            End If

            Dim paramSetDirPath As String = IO.Path.Combine(My.Computer.FileSystem.CurrentDirectory, "DriveParameterSets", selectedValue.Replace(" ", "_") & ".xml")

            _drive.LoadParameterSet(paramSetDirPath)
        Catch ex As Exception
            ActivityLog.LogException(ex)
        End Try
    End Sub
End Class
