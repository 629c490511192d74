' Presents a wagon's six face materials as SingleFaceMaterialVM objects and funnels each face's
' MaterialChanged into one event of its own, tagged with the face type. The constructor seeds
' every face from SceneryMaterialData file names and keeps that data for file-name validation.
' Face queries walk SupportedModelFaceTypes through GetMaterialFileName, and ClearAllCommand
' clears all six faces in turn.
Imports System.Linq
Imports Zenletix.SpikemarkCore
Imports Zenletix.SpikemarkWPF.Commands

Namespace ViewModels.Visuals
Public Class WagonMaterialVM
    Inherits BaseViewModel
    Implements IMaterialData

#Region "Events"

    ''' <summary>
    ''' Raised when a face object is swapped and whenever a current face reports its own change.
    ''' </summary>
    Public Event MaterialChanged(sender As Object, updatedFaceType As ModelFaceType) Implements IMaterialData.MaterialChanged

#End Region 'Events

    ''' <summary>
    ''' Within this class it is read only by IsValidFileName; the face objects are built from its
    ''' file names at construction.
    ''' </summary>
    Private _backingData As SceneryMaterialData
#Region "Properties"

#Region "faceMaterial Model"

    ''' <summary>
    ''' Setter rule shared by all six faces: assigning the same instance does nothing. Otherwise the
    ''' old face is unhooked before the new one is hooked, so a replaced face stops forwarding.
    ''' MaterialChanged fires with this face's type even when the new value is Nothing.
    ''' </summary>
    Public Property TopMaterial As SingleFaceMaterialVM
        Get
            Return _topMaterial
        End Get
        Set(value As SingleFaceMaterialVM)
            If _topMaterial Is value = False Then
                If _topMaterial Is Nothing = False Then
                    RemoveHandler _topMaterial.MaterialChanged, AddressOf OnMaterialChanged
                End If
                _topMaterial = value
                If _topMaterial Is Nothing = False Then
                    AddHandler _topMaterial.MaterialChanged, AddressOf OnMaterialChanged
                End If
                RaiseEvent MaterialChanged(Me, ModelFaceType.Top)
            End If
        End Set
    End Property
    Dim _topMaterial As SingleFaceMaterialVM

    Public Property BottomMaterial As SingleFaceMaterialVM
        Get
            Return _bottomMaterial
        End Get
        Set(value As SingleFaceMaterialVM)
            If _bottomMaterial Is value = False Then
                If _bottomMaterial Is Nothing = False Then
                    RemoveHandler _bottomMaterial.MaterialChanged, AddressOf OnMaterialChanged
                End If
                _bottomMaterial = value
                If _bottomMaterial Is Nothing = False Then
                    AddHandler _bottomMaterial.MaterialChanged, AddressOf OnMaterialChanged
                End If
                RaiseEvent MaterialChanged(Me, ModelFaceType.Bottom)
            End If
        End Set
    End Property

    Dim _bottomMaterial As SingleFaceMaterialVM

    Public Property LeftMaterial As SingleFaceMaterialVM
        Get
            Return _leftMaterial
        End Get
        Set(value As SingleFaceMaterialVM)
            If _leftMaterial Is value = False Then
                If _leftMaterial Is Nothing = False Then
                    RemoveHandler _leftMaterial.MaterialChanged, AddressOf OnMaterialChanged
                End If
                _leftMaterial = value
                If _leftMaterial Is Nothing = False Then
                    AddHandler _leftMaterial.MaterialChanged, AddressOf OnMaterialChanged
                End If
                RaiseEvent MaterialChanged(Me, ModelFaceType.Left)
            End If
        End Set
    End Property

    Dim _leftMaterial As SingleFaceMaterialVM

    Public Property RightMaterial As SingleFaceMaterialVM
        Get
            Return _rightMaterial
        End Get
        Set(value As SingleFaceMaterialVM)
            If _rightMaterial Is value = False Then
                If _rightMaterial Is Nothing = False Then
                    RemoveHandler _rightMaterial.MaterialChanged, AddressOf OnMaterialChanged
                End If
                _rightMaterial = value
                If _rightMaterial Is Nothing = False Then
                    AddHandler _rightMaterial.MaterialChanged, AddressOf OnMaterialChanged
                End If
                RaiseEvent MaterialChanged(Me, ModelFaceType.Right)
            End If
        End Set
    End Property

    Dim _rightMaterial As SingleFaceMaterialVM

    Public Property FrontMaterial As SingleFaceMaterialVM
        Get
            Return _frontMaterial
        End Get
        Set(value As SingleFaceMaterialVM)
            If _frontMaterial Is value = False Then
                If _frontMaterial Is Nothing = False Then
                    RemoveHandler _frontMaterial.MaterialChanged, AddressOf OnMaterialChanged
                End If
                _frontMaterial = value
                If _frontMaterial Is Nothing = False Then
                    AddHandler _frontMaterial.MaterialChanged, AddressOf OnMaterialChanged
                End If
                RaiseEvent MaterialChanged(Me, ModelFaceType.Front)
            End If
        End Set
    End Property

    Dim _frontMaterial As SingleFaceMaterialVM

    Public Property BackMaterial As SingleFaceMaterialVM
        Get
            Return _backMaterial
        End Get
        Set(value As SingleFaceMaterialVM)
            If _backMaterial Is value = False Then
                If _backMaterial Is Nothing = False Then
                    RemoveHandler _backMaterial.MaterialChanged, AddressOf OnMaterialChanged
                End If
                _backMaterial = value
                If _backMaterial Is Nothing = False Then
                    AddHandler _backMaterial.MaterialChanged, AddressOf OnMaterialChanged
                End If
                RaiseEvent MaterialChanged(Me, ModelFaceType.Back)
            End If
        End Set
    End Property

    Dim _backMaterial As SingleFaceMaterialVM
#End Region 'faceMaterial Model

#Region "Wpf Tings"

    Public ReadOnly Property SupportedModelFaceTypes As List(Of ModelFaceType) Implements IMaterialData.SupportedModelFaceTypes
        Get
            Return _SupportedModelFaceTypes
        End Get
    End Property

    ''' <summary>
    ''' Order here sets the order of GetMaterialModelFaces results, and the getter hands out this
    ''' same list instance.
    ''' </summary>
    Dim _SupportedModelFaceTypes As New List(Of ModelFaceType) From {ModelFaceType.Top,
                                                                     ModelFaceType.Bottom,
                                                                     ModelFaceType.Left,
                                                                     ModelFaceType.Right,
                                                                     ModelFaceType.Front,
                                                                     ModelFaceType.Back}

    ''' <summary>
    ''' Set once by InitializeCommands during construction to run ClearAll.
    ''' </summary>
    Public Property ClearAllCommand As RelayCommand

#End Region 'Wpf Tings

#End Region 'Properties

    ''' <summary>
    ''' True when at least one face has a non-empty file name. For example, with only the front set
    ''' it is True, and GetMaterialModelFaces returns just Front.
    ''' </summary>
    Public ReadOnly Property HasMaterialFaces As Boolean Implements IMaterialData.HasMaterialFaces
        Get
            Return SupportedModelFaceTypes.Any(Function(face) Not String.IsNullOrEmpty(GetMaterialFileName(face)))
        End Get
    End Property

    ''' <summary>
    ''' Faces are assigned through the property setters so their handlers get wired. The
    ''' MaterialChanged each setter raises here reaches no listener, since none can subscribe before
    ''' construction ends.
    ''' </summary>
    Public Sub New(ByRef sceneryMaterial As SceneryMaterialData)
        MyBase.New(False)

        TopMaterial = New SingleFaceMaterialVM(ModelFaceType.Top, "Top", sceneryMaterial.TopMaterialFile)
        BottomMaterial = New SingleFaceMaterialVM(ModelFaceType.Bottom, "Bottom", sceneryMaterial.BottomMaterialFile)
        LeftMaterial = New SingleFaceMaterialVM(ModelFaceType.Left, "Left", sceneryMaterial.LeftMaterialFile)
        RightMaterial = New SingleFaceMaterialVM(ModelFaceType.Right, "Right", sceneryMaterial.RightMaterialFile)
        FrontMaterial = New SingleFaceMaterialVM(ModelFaceType.Front, "Front", sceneryMaterial.FrontMaterialFile)
        BackMaterial = New SingleFaceMaterialVM(ModelFaceType.Back, "Back", sceneryMaterial.BackMaterialFile)

        _backingData = sceneryMaterial

        InitializeCommands()
    End Sub

    ''' <summary>
    ''' Maps a face type to that face's current file name; a type outside the six cases returns
    ''' Nothing.
    ''' </summary>
    Public Function GetMaterialFileName(sideIndex As ModelFaceType) As String Implements IMaterialData.GetMaterialFileName
        Dim retVal = Nothing

        Select Case sideIndex
            Case ModelFaceType.Top
                retVal = TopMaterial.MaterialFileName
            Case ModelFaceType.Bottom
                retVal = BottomMaterial.MaterialFileName
            Case ModelFaceType.Left
                retVal = LeftMaterial.MaterialFileName
            Case ModelFaceType.Right
                retVal = RightMaterial.MaterialFileName
            Case ModelFaceType.Front
                retVal = FrontMaterial.MaterialFileName
            Case ModelFaceType.Back
                retVal = BackMaterial.MaterialFileName
        End Select
        Return retVal
    End Function

    ''' <summary>
    ''' Delegates to the backing SceneryMaterialData, so the validity rules live there.
    ''' </summary>
    Public Function IsValidFileName(fileName As String) As Boolean Implements IMaterialData.IsValidFileName
        Return _backingData.ValidateFileName(fileName)
    End Function

    Public Function GetMaterialModelFaces() As List(Of ModelFaceType) Implements IMaterialData.GetMaterialModelFaces
        ' Same test as HasMaterialFaces, but returns the matching faces in SupportedModelFaceTypes
        ' order instead of a yes or no.
        Return SupportedModelFaceTypes.Where(Function(face) Not String.IsNullOrEmpty(GetMaterialFileName(face))).ToList
    End Function

#Region "Commands"

    ''' <summary>
    ''' Clears each face through its own ClearFileName; any change event a face raises is forwarded
    ''' by OnMaterialChanged.
    ''' </summary>
    Public Sub ClearAll()
        TopMaterial.ClearFileName()
        BottomMaterial.ClearFileName()
        LeftMaterial.ClearFileName()
        RightMaterial.ClearFileName()
        FrontMaterial.ClearFileName()
        BackMaterial.ClearFileName()
    End Sub

#End Region

#Region "Initializers"

    Private Sub InitializeCommands()
        ClearAllCommand = New RelayCommand(AddressOf ClearAll)
    End Sub

#End Region

#Region "Event Handlers"

    ''' <summary>
    ''' Re-raises a face's change with this object as sender, so listeners see the wagon-level view
    ''' model while the face type identifies which face changed.
    ''' </summary>
    Private Sub OnMaterialChanged(sender As Object, e As ModelFaceType)
        RaiseEvent MaterialChanged(Me, e)
    End Sub

#End Region

End Class
End Namespace
