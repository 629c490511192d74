' Saves the application's window layout as XML and restores it later. It covers the main window's
' bounds, state and workspace, its column and panel sizes, the load cell order and the stage model
' camera, plus every open pop-out window. Save walks the open windows and writes one element for
' each window of a recognised type. Load reads the same element names back: it restores the main
' window and its embedded CueJogControl first, then creates, positions, owns and shows one new
' window for each pop-out element. Most pixel sizes that Save captures come back as star weights,
' so panes keep their saved proportions rather than their exact pixel sizes.
Imports System.Windows
Imports System.Windows.Media.Media3D
Imports System.Xml
Imports Zenletix.SpikemarkCore
Imports Zenletix.SpikemarkWPF.Controls
Imports Zenletix.SpikemarkWPF.Models
Imports Zenletix.SpikemarkWPF.ViewModels

''' <summary>
''' Holds no state of its own; everything it restores or records lives on the windows, their
''' controls, and ModelManager.Instance.
''' </summary>
Public Class WindowLayoutManager

    Implements ISettings

    ''' <summary>
    ''' Works in two phases. The first mainWindow element, if there is one, restores the main
    ''' window. Then each pop-out element anywhere in doc opens a new window, whether or not a
    ''' mainWindow element was found. A missing child element reads as Nothing through the XML Value
    ''' property, and VB compares Nothing equal to "", so the &lt;&gt; "" checks below skip absent
    ''' elements.
    ''' </summary>
    Public Sub Load(doc As XDocument) Implements ISettings.Load

        ' Descendants searches the whole document, so the element is found at any depth, and only
        ' the first match is used.
        Dim windows = doc.Descendants(XName.Get("mainWindow"))
        If windows.Count > 0 Then
            Dim windowKey = windows.First
            Dim wnd = CType(My.Application.MainWindow, MainWindow)
            ' Move Window to last position
            XMLHelper.ParseDouble(wnd.Left, windowKey.Elements(XName.Get("left")).Value)
            XMLHelper.ParseDouble(wnd.Top, windowKey.Elements(XName.Get("top")).Value)
            XMLHelper.ParseDouble(wnd.Width, windowKey.Elements(XName.Get("width")).Value)
            XMLHelper.ParseDouble(wnd.Height, windowKey.Elements(XName.Get("height")).Value)
            ' The local is seeded with the current state and assigned back after parsing. Save
            ' writes the state as its integer value.
            Dim state = wnd.WindowState
            XMLHelper.ParseEnum(state, windowKey.Elements(XName.Get("state")).Value)
            wnd.WindowState = state
            ' Save records rendered pixel widths, and here they become star weights. For example,
            ' a main column saved at 900 and an inspector at 300 come back as 900* and 300*, a 3:1
            ' split. The Integer local makes each weight a whole number.
            If windowKey.Elements(XName.Get("mainColumnWidth")).Value <> "" Then
                Dim mainColumnDouble As Integer = 0
                XMLHelper.ParseDouble(mainColumnDouble, windowKey.Elements(XName.Get("mainColumnWidth")).Value)
                wnd.MainColumn.Width = New GridLength(mainColumnDouble, GridUnitType.Star)
            End If
            ' This star weight is replaced further down by a pixel width computed from the same
            ' element.
            If windowKey.Elements(XName.Get("inspectorColumnWidth")).Value <> "" Then
                Dim inspectorColumnDouble As Integer = 0
                XMLHelper.ParseDouble(inspectorColumnDouble, windowKey.Elements(XName.Get("inspectorColumnWidth")).Value)
                wnd.InspectorColumn.Width = New GridLength(inspectorColumnDouble, GridUnitType.Star)
            End If
            If windowKey.Elements(XName.Get("selectedWorkspace")).Value <> "" Then
                ' Jog is the starting value, and the parsed element value replaces it.
                Dim workspaceId = WorkspaceManager.Workspaces.Jog
                XMLHelper.ParseEnum(workspaceId, windowKey.Elements(XName.Get("selectedWorkspace")).Value)
                wnd.WorkspaceManager.WorkspaceId = workspaceId

            End If
            Dim modelRowHeightPercentage As Double
            XMLHelper.ParseDouble(modelRowHeightPercentage, windowKey.Elements(XName.Get("modelRowHeight")).Value)
            modelRowHeightPercentage = If(modelRowHeightPercentage > 1, 0.5, modelRowHeightPercentage)
            ' Save writes the inspector column's pixel width, so it is taken here as a share of
            ' the window width restored above.
            Dim inspectorColumnPercentage As Double
            XMLHelper.ParseDouble(inspectorColumnPercentage, windowKey.Elements(XName.Get("inspectorColumnWidth")).Value)
            ' Worked example with the window restored to 1200 wide: a saved 300 gives 0.25 and so
            ' 300 px, while a saved 1500 gives 1.25, which exceeds 1 and falls back to 0.2, so 240
            ' px. An inspector saved wider than the window is capped to a fifth of it.
            inspectorColumnPercentage = If(inspectorColumnPercentage / wnd.Width > 1, 0.2, inspectorColumnPercentage / wnd.Width)
            ' GridLengthConverter turns a plain number into a pixel GridLength. The inspector
            ' therefore ends up at a fixed width while MainColumn keeps the star weight set above.
            wnd.InspectorColumn.Width = New GridLengthConverter().ConvertFrom(inspectorColumnPercentage * wnd.Width)
            ' The model receives the whole document. Save writes its content inside a
            ' showstopperTree element under mainWindow, so this runs only when a mainWindow
            ' element exists.
            ModelManager.Instance.ShowstopperModel.Load(doc)

            ' The list is cleared first so it ends up equal to the saved sequence instead of
            ' growing on each load. Save writes the GUIDs in list order, so the order survives a
            ' save and load.
            wnd.LoadCellSaveOrder.Clear()
            Dim loadCellIds = windowKey.Elements(XName.Get("loadCellOrder")).Descendants(XName.Get("loadCellMotorId"))
            For Each idElement In loadCellIds
                Dim id As Guid
                XMLHelper.ParseGUID(id, idElement.Value)
                wnd.LoadCellSaveOrder.Add(id)
            Next

            ' Precondition: the main content must be a CueJogControl, or CType throws
            ' InvalidCastException. Save uses TryCast and simply omits the jog elements when it is
            ' not one. Every step from here to the end of this block depends on this control.
            Dim jogControl = CType(wnd.MainContentControl.Content, CueJogControl)

            Dim playbacksControlCol = windowKey.Descendants(XName.Get("playbacksControl"))

            ' Only the first playbacksControl element counts. Its width, the playbacks control's
            ' rendered width at save time, becomes the column's star weight.
            If playbacksControlCol.Any Then
                Dim playbackKey = playbacksControlCol.First
                If playbackKey.Elements(XName.Get("width")).Value <> "" Then
                    Dim playbacksControlWidth As Integer = 0
                    XMLHelper.ParseDouble(playbacksControlWidth, playbackKey.Elements(XName.Get("width")).Value)
                    jogControl.PlaybacksControlColumn.Width = New GridLength(playbacksControlWidth, GridUnitType.Star)
                End If
            End If

            ' A model element puts the main window's shared MainStageControl into the jog
            ' control's model host and sends its camera home. No camera values are read from this
            ' element, only its width.
            Dim modelColumns = windowKey.Descendants(XName.Get("model"))
            If modelColumns.Any Then
                Dim modelKey = modelColumns.First
                Dim modelViewerA As StageModelControlActual
                modelViewerA = CType(My.Application.MainWindow, MainWindow).StageVisualVM.MainStageControl
                jogControl.modelControl.Content = modelViewerA

                ' The view model is taken from the control's DataContext, and homing is skipped
                ' when that is Nothing.
                Dim viewvm = CType(modelViewerA.DataContext, ViewModels.StageVisuals.VisualizerVM)

                If viewvm IsNot Nothing Then
                    viewvm.MoveCameraToHome()
                End If

                If modelKey.Elements(XName.Get("width")).Value <> "" Then
                    Dim modelWidth As Integer = 0
                    XMLHelper.ParseDouble(modelWidth, modelKey.Elements(XName.Get("width")).Value)
                    jogControl.ModelControlColumn.Width = New GridLength(modelWidth, GridUnitType.Star)
                End If

            End If

            ' A modelAb3d element also restores the camera. Both this branch and the Else branch
            ' finish with the same shared MainStageControl placed in the model host.
            Dim modelColumnsAb3d = windowKey.Descendants(XName.Get("modelAb3d"))
            If modelColumnsAb3d.Any Then
                Dim modelKey = modelColumnsAb3d.First
                Dim modelViewerA As StageModelControlActual
                modelViewerA = CType(My.Application.MainWindow, MainWindow).StageVisualVM.MainStageControl

                Dim viewvm = CType(modelViewerA.DataContext, ViewModels.StageVisuals.VisualizerVM)

                Dim cameraModelOffset = New Vector3D()
                XMLHelper.ParseVector3D(cameraModelOffset, modelKey.Elements(XName.Get("cameraOffset")).Value)
                Dim cameraRotationTarget = New Vector3D(0, 0, 0)
                XMLHelper.ParseVector3D(cameraRotationTarget, modelKey.Elements(XName.Get("cameraTargetPosition")).Value)
                Dim cameraRotationCenterTarget = New Vector3D(0, 0, 0)
                XMLHelper.ParseVector3D(cameraRotationCenterTarget, modelKey.Elements(XName.Get("cameraRotationTarget")).Value)

                If viewvm IsNot Nothing Then
                    ' A zero offset, equal to the Vector3D default the local starts from, sends
                    ' the camera home. Otherwise the camera moves to the saved offset, with the
                    ' target and rotation centre converted coordinate for coordinate to Point3D.
                    If cameraModelOffset <> New Vector3D() Then
                        viewvm.MoveCameraToPoint(cameraModelOffset, CType(cameraRotationTarget, Point3D), CType(cameraRotationCenterTarget, Point3D))
                    Else
                        viewvm.MoveCameraToHome()
                    End If
                End If

                ' These four are written after the camera move, so any change that move makes to
                ' distance, heading, attitude or bank is overwritten with the saved values.
                XMLHelper.ParseDouble(modelViewerA.Camera.Distance, modelKey.Elements(XName.Get("cameraDistance")).Value)
                XMLHelper.ParseDouble(modelViewerA.Camera.Heading, modelKey.Elements(XName.Get("cameraHeading")).Value)
                XMLHelper.ParseDouble(modelViewerA.Camera.Attitude, modelKey.Elements(XName.Get("cameraAttitude")).Value)
                XMLHelper.ParseDouble(modelViewerA.Camera.Bank, modelKey.Elements(XName.Get("cameraBank")).Value)

                jogControl.modelControl.Content = modelViewerA
                ' As with the other columns, the saved pixel width comes back as a whole-number
                ' star weight.
                If modelKey.Elements(XName.Get("width")).Value <> "" Then
                    Dim modelWidth As Integer = 0
                    XMLHelper.ParseDouble(modelWidth, modelKey.Elements(XName.Get("width")).Value)
                    jogControl.ModelControlColumn.Width = New GridLength(modelWidth, GridUnitType.Star)
                End If
            Else
                ' Reached when there is no modelAb3d element; Save omits it when the model host
                ' holds no StageModelControlActual. The shared control is still homed and placed
                ' in the host here.
                Dim modelAb3d As StageModelControlActual
                modelAb3d = CType(My.Application.MainWindow, MainWindow).StageVisualVM.MainStageControl
                Dim modelVm = CType(modelAb3d.DataContext, ViewModels.StageVisuals.VisualizerVM)
                modelVm.MoveCameraToHome()

                jogControl.modelControl.Content = modelAb3d
            End If

            ' The four sizes come back as star weights in two pairs. For example, a stagehand
            ' model saved at 600 and a device panel at 200 split the width 3:1. The model and
            ' lower-panel heights split the height the same way.
            Dim internalPanels = windowKey.Descendants(XName.Get("internalPanels"))
            If internalPanels.Any Then
                Dim panelKey = internalPanels.First
                Dim devicePanelWidth As Integer = 0
                Dim modelWidth As Integer = 0
                XMLHelper.ParseDouble(modelWidth, panelKey.Elements(XName.Get("stagehandModelWidth")).Value)

                XMLHelper.ParseDouble(devicePanelWidth, panelKey.Elements(XName.Get("devicePanelWidth")).Value)

                jogControl.StageModelColumn.Width = New GridLength(modelWidth, GridUnitType.Star)
                jogControl.ShowstopperColumn.Width = New GridLength(devicePanelWidth, GridUnitType.Star)

                Dim modelHeight As Integer = 0
                Dim panelHeight As Integer = 0

                XMLHelper.ParseDouble(modelHeight, panelKey.Elements(XName.Get("stagehandModelHeight")).Value)

                XMLHelper.ParseDouble(panelHeight, panelKey.Elements(XName.Get("lowerPanelHeight")).Value)
                jogControl.StageModelRow.Height = New GridLength(modelHeight, GridUnitType.Star)
                jogControl.CuesJogRow.Height = New GridLength(panelHeight, GridUnitType.Star)

            End If
        End If

        'Load non-singleton windows
        For Each windowKey In doc.Descendants(XName.Get("modelViewer"))

            ' Each modelViewer element opens a new viewer on a fresh control from
            ' CreateStageControl, not the main window's shared control. Only the window bounds are
            ' restored, with no camera.
            Dim stageControl = CType(My.Application.MainWindow, MainWindow).StageVisualVM

            Dim modelWindow As New StageModelViewerNew
            XMLHelper.ParseDouble(modelWindow.Left, windowKey.Elements(XName.Get("left")).Value)
            XMLHelper.ParseDouble(modelWindow.Top, windowKey.Elements(XName.Get("top")).Value)
            XMLHelper.ParseDouble(modelWindow.Width, windowKey.Elements(XName.Get("width")).Value)
            XMLHelper.ParseDouble(modelWindow.Height, windowKey.Elements(XName.Get("height")).Value)

            Dim newstageControl = stageControl.CreateStageControl

            ' In WPF, an owned window stays above its owner and is minimised and closed together
            ' with it.
            modelWindow.Owner = My.Application.MainWindow
            modelWindow.CurrentView = newstageControl
            modelWindow.Show()

        Next

        ' This reads the element Save writes for each StageModelViewerNew. It rebuilds the window
        ' with a fresh stage control and restores that control's camera the same way the main
        ' window's model is restored.
        For Each windowKey In doc.Descendants(XName.Get("modelAb3dViewer"))

            Dim stageControl = CType(My.Application.MainWindow, MainWindow).StageVisualVM

            Dim modelWindow As New StageModelViewerNew
            XMLHelper.ParseDouble(modelWindow.Left, windowKey.Elements(XName.Get("left")).Value)
            XMLHelper.ParseDouble(modelWindow.Top, windowKey.Elements(XName.Get("top")).Value)
            XMLHelper.ParseDouble(modelWindow.Width, windowKey.Elements(XName.Get("width")).Value)
            XMLHelper.ParseDouble(modelWindow.Height, windowKey.Elements(XName.Get("height")).Value)

            Dim modelAb3dViewer = stageControl.CreateStageControl

            Dim cameraModelOffset = New Vector3D()
            XMLHelper.ParseVector3D(cameraModelOffset, windowKey.Elements(XName.Get("cameraOffset")).Value)
            Dim cameraRotationTarget = New Vector3D(0, 0, 0)
            XMLHelper.ParseVector3D(cameraRotationTarget, windowKey.Elements(XName.Get("cameraTargetPosition")).Value)
            Dim cameraRotationCenterTarget = New Vector3D(0, 0, 0)
            XMLHelper.ParseVector3D(cameraRotationCenterTarget, windowKey.Elements(XName.Get("cameraRotationTarget")).Value)

            Dim vm As ViewModels.StageVisuals.VisualizerVM
            vm = CType(modelAb3dViewer.DataContext, ViewModels.StageVisuals.VisualizerVM)

            ' A view model with a non-zero saved offset moves the camera to the saved point; every
            ' other case goes to the home position.
            If vm IsNot Nothing And cameraModelOffset <> New Vector3D() Then
                vm.MoveCameraToPoint(cameraModelOffset, CType(cameraRotationTarget, Point3D), CType(cameraRotationCenterTarget, Point3D))
            Else
                vm.MoveCameraToHome()
            End If

            ' These are set after the move, for the same reason as in the main window's model
            ' branch.
            XMLHelper.ParseDouble(modelAb3dViewer.Camera.Distance, windowKey.Elements(XName.Get("cameraDistance")).Value)
            XMLHelper.ParseDouble(modelAb3dViewer.Camera.Heading, windowKey.Elements(XName.Get("cameraHeading")).Value)
            XMLHelper.ParseDouble(modelAb3dViewer.Camera.Attitude, windowKey.Elements(XName.Get("cameraAttitude")).Value)
            XMLHelper.ParseDouble(modelAb3dViewer.Camera.Bank, windowKey.Elements(XName.Get("cameraBank")).Value)

            modelWindow.Owner = My.Application.MainWindow
            modelWindow.CurrentView = modelAb3dViewer
            modelWindow.Show()

        Next


        ' Each propertyEditor element opens a PropertyEditorWindow. It gets its own
        ' MotorEditorViewModel, filled by CopyFrom from the main editor's view model rather than
        ' bound to that same object.
        For Each windowKey In doc.Descendants(XName.Get("propertyEditor"))

            Dim propertyWindow As New PropertyEditorWindow
            XMLHelper.ParseDouble(propertyWindow.Left, windowKey.Elements(XName.Get("left")).Value)
            XMLHelper.ParseDouble(propertyWindow.Top, windowKey.Elements(XName.Get("top")).Value)
            XMLHelper.ParseDouble(propertyWindow.Width, windowKey.Elements(XName.Get("width")).Value)
            XMLHelper.ParseDouble(propertyWindow.Height, windowKey.Elements(XName.Get("height")).Value)

            Dim propertyEditor As ViewModels.MotorEditorViewModel
            propertyEditor = New ViewModels.MotorEditorViewModel

            propertyEditor.CopyFrom(CType(CType(My.Application.MainWindow, MainWindow).ctlMotorEditor.DataContext, ViewModels.MotorEditorViewModel))

            propertyWindow.Owner = My.Application.MainWindow
            propertyWindow.MotorEditor.DataContext = propertyEditor
            propertyWindow.Show()

        Next

        ' Each showstopperStatus element opens a pop-out bound to the shared
        ' ModelManager.Instance, the same object whose ShowstopperModel is loaded above.
        For Each windowKey In doc.Descendants(XName.Get("showstopperStatus"))

            Dim mainWnd = CType(My.Application.MainWindow, MainWindow)
            Dim showstopperWindow As AddressableEStopPopOut
            showstopperWindow = New AddressableEStopPopOut
            XMLHelper.ParseDouble(showstopperWindow.Left, windowKey.Elements(XName.Get("left")).Value)
            XMLHelper.ParseDouble(showstopperWindow.Top, windowKey.Elements(XName.Get("top")).Value)
            XMLHelper.ParseDouble(showstopperWindow.Width, windowKey.Elements(XName.Get("width")).Value)
            XMLHelper.ParseDouble(showstopperWindow.Height, windowKey.Elements(XName.Get("height")).Value)

            showstopperWindow.Owner = My.Application.MainWindow
            showstopperWindow.AddressableEStopPopOut.DataContext = ModelManager.Instance
            showstopperWindow.Show()

        Next

        ' The cue control window is built around the main window's CueCommands, so its commands
        ' act on the same cue commands as the main window.
        For Each windowKey In doc.Descendants(XName.Get("cueControl"))

            Dim mainWnd = CType(My.Application.MainWindow, MainWindow)
            Dim cueControl As New CueControlWindow(mainWnd.CueCommands)

            XMLHelper.ParseDouble(cueControl.Left, windowKey.Elements(XName.Get("left")).Value)
            XMLHelper.ParseDouble(cueControl.Top, windowKey.Elements(XName.Get("top")).Value)
            XMLHelper.ParseDouble(cueControl.Width, windowKey.Elements(XName.Get("width")).Value)
            XMLHelper.ParseDouble(cueControl.Height, windowKey.Elements(XName.Get("height")).Value)

            cueControl.Owner = My.Application.MainWindow
            cueControl.Show()

        Next

        ' Each loadCellsOverview window gets a new view model over the main window's filtered
        ' stagehands and its selection manager.
        For Each windowKey In doc.Descendants(XName.Get("loadCellsOverview"))

            Dim mainWnd = CType(My.Application.MainWindow, MainWindow)
            Dim loadCellControl As New LoadCellsOverview(New ViewModels.LoadCellOverviewViewModel(mainWnd.FilterableStagehands.Filtered, mainWnd.StagehandSelectionManager))

            XMLHelper.ParseDouble(loadCellControl.Left, windowKey.Elements(XName.Get("left")).Value)
            XMLHelper.ParseDouble(loadCellControl.Top, windowKey.Elements(XName.Get("top")).Value)
            XMLHelper.ParseDouble(loadCellControl.Width, windowKey.Elements(XName.Get("width")).Value)
            XMLHelper.ParseDouble(loadCellControl.Height, windowKey.Elements(XName.Get("height")).Value)

            loadCellControl.Owner = My.Application.MainWindow
            loadCellControl.Show()

        Next

        ' The playbacks pop-out is wired to the main window's CueCommands and to the
        ' PlaybackManager of the main window's show.
        For Each windowKey In doc.Descendants(XName.Get("playbacksWindow"))
            Dim mainWnd = CType(My.Application.MainWindow, MainWindow)
            Dim playbackWindow As New PlaybacksWindow

            XMLHelper.ParseDouble(playbackWindow.Left, windowKey.Elements(XName.Get("left")).Value)
            XMLHelper.ParseDouble(playbackWindow.Top, windowKey.Elements(XName.Get("top")).Value)
            XMLHelper.ParseDouble(playbackWindow.Width, windowKey.Elements(XName.Get("width")).Value)
            XMLHelper.ParseDouble(playbackWindow.Height, windowKey.Elements(XName.Get("height")).Value)

            playbackWindow.Owner = My.Application.MainWindow
            playbackWindow.playbacksControl.CueCommands = mainWnd.CueCommands
            playbackWindow.playbacksControl.PlaybackManager = mainWnd.MyShow.PlaybackManager
            playbackWindow.Show()
        Next

        ' The control devices pop-out receives the main window's show through its inner
        ' ControldDevPopOut control.
        For Each windowKey In doc.Descendants(XName.Get("controlDevicesPopOut"))
            Dim mainWnd = CType(My.Application.MainWindow, MainWindow)
            Dim controlDevicesPopOut As New ControlDevicesPopOut

            XMLHelper.ParseDouble(controlDevicesPopOut.Left, windowKey.Elements(XName.Get("left")).Value)
            XMLHelper.ParseDouble(controlDevicesPopOut.Top, windowKey.Elements(XName.Get("top")).Value)
            XMLHelper.ParseDouble(controlDevicesPopOut.Width, windowKey.Elements(XName.Get("width")).Value)
            XMLHelper.ParseDouble(controlDevicesPopOut.Height, windowKey.Elements(XName.Get("height")).Value)

            controlDevicesPopOut.Owner = My.Application.MainWindow
            controlDevicesPopOut.ControldDevPopOut.MyShow = mainWnd.MyShow
            controlDevicesPopOut.Show()
        Next
    End Sub

    ''' <summary>
    ''' Writes one element for each open window of a recognised type, in the order
    ''' My.Application.Windows lists them, and nothing for any other window. All elements go out at
    ''' the writer's current level, so the caller must have a parent element open. Because w is
    ''' typed Object, reads such as w.Left are late-bound.
    ''' </summary>
    Public Sub Save(writer As XmlWriter) Implements ISettings.Save
        For Each w As Object In My.Application.Windows

            If TypeOf w Is MainWindow Then
                With CType(w, MainWindow)

                    writer.WriteStartElement("mainWindow")
                    writer.WriteStartElement("left")
                    writer.WriteValue(.Left)
                    writer.WriteEndElement()
                    writer.WriteStartElement("top")
                    writer.WriteValue(.Top)
                    writer.WriteEndElement()
                    writer.WriteStartElement("width")
                    writer.WriteValue(.Width)
                    writer.WriteEndElement()
                    writer.WriteStartElement("height")
                    writer.WriteValue(.Height)
                    writer.WriteEndElement()
                    writer.WriteStartElement("state")
                    ' The state is written as its integer value, which Load parses back into
                    ' WindowState.
                    writer.WriteValue(CInt(.WindowState))
                    writer.WriteEndElement()
                    writer.WriteStartElement("selectedWorkspace")
                    writer.WriteValue(.WorkspaceManager.WorkspaceId)
                    writer.WriteEndElement()

                    ' The showstopper model writes its own content inside this wrapper, nested in
                    ' mainWindow. Load hands the whole document back to ShowstopperModel.Load.
                    writer.WriteStartElement("showstopperTree")
                    ModelManager.Instance.ShowstopperModel.Save(writer)
                    writer.WriteEndElement()

                    writer.WriteStartElement("loadCellOrder")
                    For Each loadCellId In .LoadCellSaveOrder
                        writer.WriteStartElement("loadCellMotorId")
                        writer.WriteValue(loadCellId.ToString)
                        writer.WriteEndElement()
                    Next

                    writer.WriteEndElement()


                    ' ActualWidth is the rendered pixel size whatever the column's unit is. Load
                    ' turns the main width into a star weight and the inspector width into a share
                    ' of the window.
                    writer.WriteStartElement("mainColumnWidth")
                    writer.WriteValue(.MainColumn.ActualWidth)
                    writer.WriteEndElement()
                    writer.WriteStartElement("inspectorColumnWidth")
                    writer.WriteValue(.InspectorColumn.ActualWidth)
                    writer.WriteEndElement()

                    Dim jogControl As CueJogControl
                    ' TryCast leaves jogControl as Nothing for any other content, and then no
                    ' playbacks, model or panel elements are written.
                    jogControl = TryCast(.MainContentControl.Content, CueJogControl)
                    If jogControl IsNot Nothing Then

                        writer.WriteStartElement("playbacksControl")
                        writer.WriteStartElement("width")
                        writer.WriteValue(jogControl.playbacksControl.ActualWidth)
                        writer.WriteEndElement()
                        writer.WriteEndElement()


                        Dim modelWindowAb3d As StageModelControlActual
                        ' A modelAb3d element is written only when the model host holds a
                        ' StageModelControlActual.
                        modelWindowAb3d = TryCast(jogControl.modelControl.Content, StageModelControlActual)
                        If modelWindowAb3d IsNot Nothing Then
                            writer.WriteStartElement("modelAb3d")
                            writer.WriteStartElement("cameraDistance")
                            writer.WriteValue(modelWindowAb3d.Camera.Distance)
                            writer.WriteEndElement()
                            writer.WriteStartElement("cameraHeading")
                            writer.WriteValue(modelWindowAb3d.Camera.Heading)
                            writer.WriteEndElement()
                            writer.WriteStartElement("cameraAttitude")
                            writer.WriteValue(modelWindowAb3d.Camera.Attitude)
                            writer.WriteEndElement()
                            writer.WriteStartElement("cameraBank")
                            writer.WriteValue(modelWindowAb3d.Camera.Bank)
                            writer.WriteEndElement()
                            writer.WriteStartElement("cameraOffset")
                            ' The three vectors are written as text with ToString and parsed back
                            ' by ParseVector3D. Load looks each value up by name, so element order
                            ' does not matter.
                            writer.WriteValue(modelWindowAb3d.Camera.Offset.ToString)
                            writer.WriteEndElement()
                            writer.WriteStartElement("cameraTargetPosition")
                            writer.WriteValue(modelWindowAb3d.Camera.TargetPosition.ToString)
                            writer.WriteEndElement()
                            writer.WriteStartElement("cameraRotationTarget")
                            writer.WriteValue(modelWindowAb3d.Camera.RotationCenterPosition.ToString)
                            writer.WriteEndElement()
                            writer.WriteStartElement("width")
                            writer.WriteValue(jogControl.ModelControlColumn.ActualWidth)
                            writer.WriteEndElement()
                            writer.WriteEndElement()
                        End If

                        ' These are the rendered sizes of the jog control's internal grid. Load
                        ' reads them as relative star weights.
                        writer.WriteStartElement("internalPanels")
                        writer.WriteStartElement("stagehandModelWidth")
                        writer.WriteValue(jogControl.StageModelColumn.ActualWidth)
                        writer.WriteEndElement()
                        writer.WriteStartElement("devicePanelWidth")
                        writer.WriteValue(jogControl.ShowstopperColumn.ActualWidth)
                        writer.WriteEndElement()
                        writer.WriteStartElement("stagehandModelHeight")
                        writer.WriteValue(jogControl.StageModelRow.ActualHeight)
                        writer.WriteEndElement()

                        writer.WriteStartElement("lowerPanelHeight")
                        writer.WriteValue(jogControl.CuesJogRow.ActualHeight)
                        writer.WriteEndElement()
                        writer.WriteEndElement()
                    End If

                    ' This closes mainWindow, so everything from left to internalPanels is nested
                    ' inside it.
                    writer.WriteEndElement()
                End With
            End If

            If TypeOf w Is StageModelViewerNew Then
                With CType(w, StageModelViewerNew)

                    writer.WriteStartElement("modelAb3dViewer")
                    writer.WriteStartElement("left")
                    writer.WriteValue(.Left)
                    writer.WriteEndElement()
                    writer.WriteStartElement("top")
                    writer.WriteValue(.Top)
                    writer.WriteEndElement()
                    writer.WriteStartElement("width")
                    writer.WriteValue(.Width)
                    writer.WriteEndElement()
                    writer.WriteStartElement("height")
                    writer.WriteValue(.Height)
                    writer.WriteEndElement()

                    Dim modelWindowAb3dViewer As StageModelControlActual
                    ' CurrentView must be a StageModelControlActual, or CType throws.
                    modelWindowAb3dViewer = CType(.CurrentView, StageModelControlActual)

                    writer.WriteStartElement("cameraDistance")
                    writer.WriteValue(modelWindowAb3dViewer.Camera.Distance)
                    writer.WriteEndElement()
                    writer.WriteStartElement("cameraHeading")
                    writer.WriteValue(modelWindowAb3dViewer.Camera.Heading)
                    writer.WriteEndElement()
                    writer.WriteStartElement("cameraAttitude")
                    writer.WriteValue(modelWindowAb3dViewer.Camera.Attitude)
                    writer.WriteEndElement()
                    writer.WriteStartElement("cameraBank")
                    writer.WriteValue(modelWindowAb3dViewer.Camera.Bank)
                    writer.WriteEndElement()
                    writer.WriteStartElement("cameraOffset")
                    writer.WriteValue(modelWindowAb3dViewer.Camera.Offset.ToString)
                    writer.WriteEndElement()
                    writer.WriteStartElement("cameraTargetPosition")
                    writer.WriteValue(modelWindowAb3dViewer.Camera.TargetPosition.ToString)
                    writer.WriteEndElement()
                    writer.WriteStartElement("cameraRotationTarget")
                    writer.WriteValue(modelWindowAb3dViewer.Camera.RotationCenterPosition.ToString)
                    writer.WriteEndElement()
                    writer.WriteEndElement()
                End With
            End If

            ' The remaining window types each write only their bounds, in the same four-element
            ' shape. Load reopens one window for each element it finds.
            If TypeOf w Is PropertyEditorWindow Then

                writer.WriteStartElement("propertyEditor")
                writer.WriteStartElement("left")
                writer.WriteValue(w.Left)
                writer.WriteEndElement()
                writer.WriteStartElement("top")
                writer.WriteValue(w.Top)
                writer.WriteEndElement()
                writer.WriteStartElement("width")
                writer.WriteValue(w.Width)
                writer.WriteEndElement()
                writer.WriteStartElement("height")
                writer.WriteValue(w.Height)
                writer.WriteEndElement()
                writer.WriteEndElement()
            End If

            ' Matches the showstopperStatus element that Load turns into an AddressableEStopPopOut
            ' bound to ModelManager.Instance.
            If TypeOf w Is AddressableEStopPopOut Then

                writer.WriteStartElement("showstopperStatus")
                writer.WriteStartElement("left")
                writer.WriteValue(w.Left)
                writer.WriteEndElement()
                writer.WriteStartElement("top")
                writer.WriteValue(w.Top)
                writer.WriteEndElement()
                writer.WriteStartElement("width")
                writer.WriteValue(w.Width)
                writer.WriteEndElement()
                writer.WriteStartElement("height")
                writer.WriteValue(w.Height)
                writer.WriteEndElement()
                writer.WriteEndElement()
            End If

            ' Matches the cueControl element; Load rebuilds the window with the main window's
            ' CueCommands.
            If TypeOf w Is CueControlWindow Then

                writer.WriteStartElement("cueControl")
                writer.WriteStartElement("left")
                writer.WriteValue(w.Left)
                writer.WriteEndElement()
                writer.WriteStartElement("top")
                writer.WriteValue(w.Top)
                writer.WriteEndElement()
                writer.WriteStartElement("width")
                writer.WriteValue(w.Width)
                writer.WriteEndElement()
                writer.WriteStartElement("height")
                writer.WriteValue(w.Height)
                writer.WriteEndElement()
                writer.WriteEndElement()
            End If

            ' Matches the loadCellsOverview element; Load gives the reopened window a new view
            ' model.
            If TypeOf w Is LoadCellsOverview Then

                writer.WriteStartElement("loadCellsOverview")
                writer.WriteStartElement("left")
                writer.WriteValue(w.Left)
                writer.WriteEndElement()
                writer.WriteStartElement("top")
                writer.WriteValue(w.Top)
                writer.WriteEndElement()
                writer.WriteStartElement("width")
                writer.WriteValue(w.Width)
                writer.WriteEndElement()
                writer.WriteStartElement("height")
                writer.WriteValue(w.Height)
                writer.WriteEndElement()
                writer.WriteEndElement()
            End If

            ' Matches the playbacksWindow element; Load reconnects the window to the main window's
            ' cue commands and playback manager.
            If TypeOf w Is PlaybacksWindow Then

                writer.WriteStartElement("playbacksWindow")
                writer.WriteStartElement("left")
                writer.WriteValue(w.Left)
                writer.WriteEndElement()
                writer.WriteStartElement("top")
                writer.WriteValue(w.Top)
                writer.WriteEndElement()
                writer.WriteStartElement("width")
                writer.WriteValue(w.Width)
                writer.WriteEndElement()
                writer.WriteStartElement("height")
                writer.WriteValue(w.Height)
                writer.WriteEndElement()
                writer.WriteEndElement()
            End If

            ' Matches the controlDevicesPopOut element; Load hands the reopened window the main
            ' window's show.
            If TypeOf w Is ControlDevicesPopOut Then

                writer.WriteStartElement("controlDevicesPopOut")
                writer.WriteStartElement("left")
                writer.WriteValue(w.Left)
                writer.WriteEndElement()
                writer.WriteStartElement("top")
                writer.WriteValue(w.Top)
                writer.WriteEndElement()
                writer.WriteStartElement("width")
                writer.WriteValue(w.Width)
                writer.WriteEndElement()
                writer.WriteStartElement("height")
                writer.WriteValue(w.Height)
                writer.WriteEndElement()
                writer.WriteEndElement()
            End If

        Next
    End Sub
End Class
