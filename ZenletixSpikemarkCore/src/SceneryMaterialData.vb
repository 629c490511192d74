' Holds the six face material file selections for a scenery item and restricts each one to
' .jpg/.jpeg files. Whenever any selection becomes dirty, this object is marked dirty too.
' ValidateFileName checks a candidate path on its own, without touching the stored selections.
Imports System.IO

''' <summary>
''' Save data for the SceneryMaterialViewModel
''' </summary>
''' <remarks>Only the file name plus the six material paths (top, down, left, right, north (front), south (back))</remarks>
Public Class SceneryMaterialData
    Inherits PersistableComponent

    Public ReadOnly Property TopMaterialFile As FileSelection
    Public ReadOnly Property BottomMaterialFile As FileSelection
    Public ReadOnly Property LeftMaterialFile As FileSelection
    Public ReadOnly Property RightMaterialFile As FileSelection
    Public ReadOnly Property FrontMaterialFile As FileSelection
    Public ReadOnly Property BackMaterialFile As FileSelection

    ''' <summary>
    ''' These extensions are shared by every FileSelection and by ValidateFileName, so changing them
    ''' affects both places.
    ''' </summary>
    Private Shared ReadOnly AllowedExtensions As String() = New String() {".jpg", ".jpeg"}

    Public Sub New(Optional ByVal topMaterialFile As String = "", Optional ByVal bottomMaterialFile As String = "",
                   Optional ByVal leftMaterialFile As String = "", Optional ByVal rightMaterialFile As String = "",
                   Optional ByVal frontMaterialFile As String = "", Optional ByVal backMaterialFile As String = "")
        ' Each face defaults to an empty path, which ValidateFileName treats as no material
        ' chosen.
        Me.TopMaterialFile = New FileSelection(topMaterialFile, AllowedExtensions, Nothing)
        Me.BottomMaterialFile = New FileSelection(bottomMaterialFile, AllowedExtensions, Nothing)
        Me.LeftMaterialFile = New FileSelection(leftMaterialFile, AllowedExtensions, Nothing)
        Me.RightMaterialFile = New FileSelection(rightMaterialFile, AllowedExtensions, Nothing)
        Me.FrontMaterialFile = New FileSelection(frontMaterialFile, AllowedExtensions, Nothing)
        Me.BackMaterialFile = New FileSelection(backMaterialFile, AllowedExtensions, Nothing)
        ' All six selections report to one handler, so the handler cannot tell which face changed.
        AddHandler Me.TopMaterialFile.IsDirtyChanged, AddressOf OnMaterialFileIsDirtyChanged
        AddHandler Me.BottomMaterialFile.IsDirtyChanged, AddressOf OnMaterialFileIsDirtyChanged
        AddHandler Me.LeftMaterialFile.IsDirtyChanged, AddressOf OnMaterialFileIsDirtyChanged
        AddHandler Me.RightMaterialFile.IsDirtyChanged, AddressOf OnMaterialFileIsDirtyChanged
        AddHandler Me.FrontMaterialFile.IsDirtyChanged, AddressOf OnMaterialFileIsDirtyChanged
        AddHandler Me.BackMaterialFile.IsDirtyChanged, AddressOf OnMaterialFileIsDirtyChanged
    End Sub

    ''' <summary>
    ''' A null or empty name is valid. Otherwise the file must exist and have an allowed extension.
    ''' For example, an existing "wall.JPG" passes, while "wall.png" or "wall" fails.
    ''' </summary>
    Public Function ValidateFileName(ByVal _fileName As String) As Boolean
        If String.IsNullOrEmpty(_fileName) Then
            Return True
        End If
        If Not File.Exists(_fileName) Then
            Return False
        End If
        Dim extension = Path.GetExtension(_fileName)
        If String.IsNullOrEmpty(extension) Then
            Return False
        End If
        ' The comparison ignores case, and FirstOrDefault gives Nothing when no extension matches.
        Dim jpeg = AllowedExtensions.FirstOrDefault(Function(ext) ext.Equals(extension, StringComparison.OrdinalIgnoreCase))
        Return jpeg IsNot Nothing
    End Function

    ''' <summary>
    ''' This only ever sets IsDirty to True, so a selection becoming clean does not clear this
    ''' object's flag.
    ''' </summary>
    Private Sub OnMaterialFileIsDirtyChanged(ByVal sender As IPersistable)
        If sender.IsDirty Then
            Me.IsDirty = True
        End If
    End Sub
End Class
