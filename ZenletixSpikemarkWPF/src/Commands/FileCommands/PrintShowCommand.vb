' Prints a summary of the loaded show, built as a WPF FlowDocument and sent through the XPS print
' path. SecureExecute lays out a front page with counts and version, then one table per stagehand,
' each followed by a page break, then one table per cue; the Create* helpers build these from rows
' on an eight-column grid, with pairs of four-wide cells, a one-plus-seven step row or one
' full-width cell. Cue tables expand playback sequences into step rows, and triggers inside steps
' recurse back into CreateStepRows. PrintFlowDocWithPageNumbers then paginates the document and
' rebuilds each page as a FixedPage with a page-number footer before writing it to the chosen
' printer.
Imports System.IO
Imports System.Printing
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Documents
Imports System.Windows.Media
Imports Zenletix.SpikemarkCore
Imports Zenletix.SpikemarkCore.GoableCollections
Imports Zenletix.SpikemarkCore.Movements
Imports Zenletix.SpikemarkCore.Spikes
Imports Zenletix.SpikemarkCore.SpikemarkActions
Imports Zenletix.SpikemarkCore.Triggers
Imports Zenletix.SpikemarkWPF.ViewModels.Movements

Namespace Commands.FileCommands

    ''' <summary>
    ''' File command that prints the current show; the show and stagehand list are held by
    ''' BaseFileCommand.
    ''' </summary>
    Public Class PrintShowCommand
        Inherits BaseFileCommand

        ''' <summary>
        ''' Used as the inset on every side of the printed content, as the top and left offset of
        ''' the page body, and as the height of the footer band.
        ''' </summary>
        Private Const PRINT_MARGIN As Integer = 50
        ''' <summary>
        ''' Passes both arguments straight to BaseFileCommand and does nothing else.
        ''' </summary>
        Public Sub New(show As Show, stagehandSource As ZENLETIX.DataStructures.UniqueObservableList(Of Zenletix.SpikemarkWPF.ViewModels.Stagehands.StagehandVM))
            MyBase.New(show, stagehandSource)
        End Sub

        ''' <summary>
        ''' Text returned by the Name override; ToString returns a different label.
        ''' </summary>
        Private _Name As String = "Print Show"

        Protected Overrides ReadOnly Property Name As String
            Get
                Return _Name
            End Get
        End Property


        ''' <summary>
        ''' The command can be run at any time, including when the show has no stagehands or cues.
        ''' </summary>
        Protected Overrides Function SecureCanExecute(parameter As Object) As Boolean
            Return True
        End Function

        ''' <summary>
        ''' Builds the whole document in print order, then hands it to PrintFlowDocWithPageNumbers,
        ''' which returns early if no writer is obtained.
        ''' </summary>
        Protected Overrides Sub SecureExecute(parameter As Object)
            ZENLETIX.Logging.ActivityLog.LogInfo(Me, "Executed")

            'Create a FlowDocument
            Dim doc As New FlowDocument
            ' Setting the font on the document makes every block, table and run inherit Arial
            ' unless it sets its own.
            doc.FontFamily = New FontFamily("Arial")

            'Add a title 
            Dim showNameText As String
            ' FileInfo throws on a null, empty or malformed path, so an unsaved show gets the
            ' title "Untitled".
            Try
                ' Name keeps the extension but drops the folder, e.g. a path ending in "Act 1.smk"
                ' gives "Act 1.smk".
                showNameText = New System.IO.FileInfo(_show.FileName).Name
            Catch ex As Exception
                showNameText = "Untitled"
            End Try
            ' The same file name is repeated in every page footer by AddHeaderAndFooter.
            Dim txt = New Run("Spikemark V6 - Show file: " & showNameText)
            txt.FontSize = 20
            txt.FontWeight = FontWeights.Bold
            txt.FontStyle = FontStyles.Italic


            Dim titlePara = New Paragraph(txt)
            doc.Blocks.Add(titlePara)

            'Add the print date
            Dim printDatePara = New Paragraph(New Run(Date.Now.ToLongDateString & " at " & Date.Now.ToShortTimeString))
            doc.Blocks.Add(printDatePara)


            'Add the number of stagehands
            Dim stagehandCountPara = New Paragraph(New Run("Number of stagehands :  " & _show.Stagehands.Count.ToString))
            doc.Blocks.Add(stagehandCountPara)

            'Add the number of cues
            Dim cueCountPara = New Paragraph(New Run("Number of cues :  " & _show.Cues.Count.ToString))
            doc.Blocks.Add(cueCountPara)

            'Add a Version stamp...
            doc.Blocks.Add(New Paragraph(New Run("Spikemark Version : " & My.Application.Info.Version.ToString)))

            'Add a new page...
            doc.Blocks.Add(New Paragraph(New Run) With {.BreakPageBefore = True})

            'Add the stagehands
            For Each sh As Stagehand In _show.Stagehands
                ' The two type checks are independent; a stagehand that is neither a Motor nor an
                ' Fx still gets the page break below, which leaves a blank page.
                If TypeOf sh Is Motor Then
                    doc.Blocks.Add(CreateMotorTable(CType(sh, Motor)))
                End If
                If TypeOf sh Is Fx Then
                    doc.Blocks.Add(CreateFxTable(CType(sh, Fx)))
                End If
                'Add a new page...
                doc.Blocks.Add(New Paragraph(New Run) With {.BreakPageBefore = True})
            Next

            'Add the cues
            Dim sortedCues As List(Of Cue) = _show.Cues.ToList
            ' Cues are printed in the order _show.Cues enumerates them, with no page breaks
            ' between cue tables.
            For Each cue As Cue In sortedCues
                doc.Blocks.Add(CreateCueTable(cue))
            Next

            'Send the fun to the printer.....
            PrintFlowDocWithPageNumbers(doc)


        End Sub

#Region "CREATE COOL DOCUMENT"

        ''' <summary>
        ''' Returns one Table per cue: its first row group holds the name and description header and
        ''' the notes, and each playback trigger adds its own row group after it.
        ''' </summary>
        Private Function CreateCueTable(cue As Cue) As Table
            Dim newTable = New Table
            newTable.BorderBrush = Brushes.LightGray
            newTable.BorderThickness = New Thickness(1)
            newTable.Padding = New Thickness(2)
            Dim tableBody As New TableRowGroup
            newTable.RowGroups.Add(tableBody)

            'Add table header
            Dim notesRow As TableRow = CreateFullWidthPlainRow(cue.Notes)

            'Clear the thickness of all the inner cells...
            For Each c As TableCell In notesRow.Cells
                ' The notes row uses the bordered plain cell, so its borders are zeroed to run the
                ' notes as free text under the header.
                c.BorderThickness = New Thickness(0)
            Next
            With tableBody.Rows
                ' The header text joins the cue name and description with " - ", e.g. "Q5 -
                ' Blackout".
                .Add(CreateTableHeader(cue.Name & " - " & cue.Description, colSpan:=2))
                .Add(notesRow)
            End With

            'For each thing that triggers a sequence create a table for that sequence (in the cue).....
            For Each trig As PlaybackGoTrigger In cue.Children
                ' The typed loop variable and the cast mean every child of the cue must be a
                ' PlaybackGoTrigger whose Executee is a Sequence; any other child throws and the
                ' print is abandoned.
                newTable.RowGroups.Add(CreateSequenceTable(CType(trig.Executee, Sequence)))
            Next
            Return newTable
        End Function

        ''' <summary>
        ''' Builds a row group whose first row names the playback and is filled with the playback's
        ''' colour, followed by the rows of each SequenceStep child; children of other types are
        ''' skipped.
        ''' </summary>
        Private Function CreateSequenceTable(seq As Sequence) As TableRowGroup
            Dim newHeadGroup As New TableRowGroup
            With newHeadGroup.Rows
                'Add the headers
                .Add(CreateHeaderRow({"Playback " & CStr(DirectCast(seq.Executor, PlaybackGoTrigger).Playback.Number), ""}, DirectCast(seq.Executor, PlaybackGoTrigger).Playback.Color))

                'Add the steps
                For Each o As Object In seq.Children
                    If TypeOf o Is SequenceStep Then
                        Dim stpRows = CreateStepRows(CType(o, SequenceStep))
                        For Each r As TableRow In stpRows
                            .Add(r)
                        Next
                    End If
                Next
            End With
            Return newHeadGroup
        End Function

        ''' <summary>
        ''' Produces one row per executee of the step, each labelled with the same "Step N" text;
        ''' trigger executees contribute their own description row and then the rows of the step
        ''' they fire.
        ''' </summary>
        Private Function CreateStepRows(sqStep As SequenceStep) As List(Of TableRow)
            Dim thingsAdded As New List(Of TableRow)

            'add the ugly bigly step number
            Dim stepName = String.Format("Step {0}", sqStep.StepNumber.ToString)
            ' The type checks are separate Ifs, so an executee matching none of them produces no
            ' row, and one matching several would produce a row for each.
            For Each goable As IGoable In sqStep.Executees
                If TypeOf goable Is MotorMovement Then
                    Dim mtmt As MotorMovement = CType(goable, MotorMovement)
                    Dim mtmtVM As New MotorMovementTextVM(CType(goable, MotorMovement))
                    ' The position symbol is appended after every value in the sentence; the cast
                    ' requires the movement's stagehand to be a Motor.
                    Dim symbol = CType(mtmt.Stagehand, Motor).Position.Symbol

                    'Build the paragraph up of inlines
                    Dim para = New Paragraph

                    'Add the first part of the sentance
                    para.Inlines.Add(New Run(String.Format("{0} {1} {2} from ", mtmt.Stagehand.Name, mtmtVM.Verb, mtmtVM.Direction)))

                    'Add the previous position stuff
                    Dim previousPositionObject As Spike = mtmt.GetPreviousPositionAsSpike()
                    ' With no previous position the sentence shows " -?- ", e.g. "Lift ... from
                    ' -?-  to 10.00m".
                    If previousPositionObject Is Nothing Then
                        para.Inlines.Add(New Run(" -?- "))
                    Else
                        ' An unnamed spike prints only its value, e.g. 3.5 with symbol "m" gives
                        ' "3.50m"; a named one gives "Trim (3.50m)".
                        If previousPositionObject.Name = "" Then
                            para.Inlines.Add(New Run(String.Format("{0}{1}", previousPositionObject.Value.ToString("F2"), symbol)))
                        Else
                            para.Inlines.Add(New Run(String.Format("{0} ({1}{2})", previousPositionObject.Name, previousPositionObject.Value.ToString("F2"), symbol)))
                        End If

                    End If

                    'Add the middle part of the middle of the sentance
                    para.Inlines.Add(New Run(" to "))

                    'Add the new position stuff
                    If mtmt.Position.Name = "" Then
                        ' The trailing space separates the target from the following "in ..."
                        ' text, e.g. "10.00m in 4.00s".
                        para.Inlines.Add(New Run(String.Format("{0}{1} ", mtmt.Position.Value.ToString("F2"), symbol)))
                    Else
                        para.Inlines.Add(New Run(String.Format("{0} ({1}{2}) ", mtmt.Position.Name, mtmt.Position.Value.ToString("F2"), symbol)))
                    End If

                    'Add the time and acceleration
                    para.Inlines.Add(New Run(String.Format("in {0}s at A: {1}{2}/s", mtmt.TotalTime.ToString("F2"), mtmt.Acceleration, symbol)))
                    ' A separate run rendered as superscript turns the preceding "/s" into a
                    ' squared unit for acceleration.
                    Dim supperScript = New Run("2")
                    supperScript.Typography.Variants = FontVariants.Superscript
                    para.Inlines.Add(supperScript)
                    ' The format indices are out of order so that {4}, the accel ramp time,
                    ' appears first, in brackets after the acceleration, e.g. " (1.00s) V: 2m/s D:
                    ' 1.5m/s".
                    para.Inlines.Add(New Run(String.Format(" ({4}s) V: {0}{1}/s D: {2}{3}/s", mtmt.Speed, symbol, mtmt.Deceleration, symbol, mtmt.AccelRampTime.ToString("F2"))))
                    ' A new run is needed for the second superscript, since a WPF inline can
                    ' belong to only one paragraph position.
                    supperScript = New Run("2")
                    supperScript.Typography.Variants = FontVariants.Superscript
                    para.Inlines.Add(supperScript)

                    'Add the ramp out time
                    para.Inlines.Add(New Run(String.Format(" ({0}s)", mtmt.DecelRampTime.ToString("F2"))))

                    'Add the whole line stuff........
                    thingsAdded.Add(CreateSteppedRowInlines(stepName, para))

                End If
                If TypeOf goable Is FxMovement Then
                    Dim fxmt As FxMovement = CType(goable, FxMovement)
                    ' Maps each switch state to the printed word; a state outside these three keys
                    ' would throw KeyNotFoundException at the lookup.
                    Dim sd As New Dictionary(Of Stagehand.SwitchState, String)
                    sd(Stagehand.SwitchState.Activated) = "On"
                    sd(Stagehand.SwitchState.Clear) = "Off"
                    sd(Stagehand.SwitchState.Unknown) = "Unchanged"
                    ' The movement's position must be an FxSpike, otherwise the cast throws.
                    Dim fxPos As FxSpike = CType(fxmt.Position, FxSpike)
                    ' All four outputs are always listed, e.g. "Fog sets Pump to On Fan to Off
                    ' Lamp to Unchanged Spare to Off".
                    Dim msg = String.Format("{0} sets {1} to {2} {3} to {4} {5} to {6} {7} to {8}", fxmt.Stagehand.Name, fxmt.Fx.Output1Name, sd(fxPos.Output1), fxmt.Fx.Output2Name, sd(fxPos.Output2), fxmt.Fx.Output3Name, sd(fxPos.Output3), fxmt.Fx.Output4Name, sd(fxPos.Output4))
                    thingsAdded.Add(CreateSteppedRow(stepName, msg))
                End If
                If TypeOf goable Is MotorUpdateAction Then
                    Dim mtuac As MotorUpdateAction = CType(goable, MotorUpdateAction)
                    ' Target motor and value are printed through their own ToString.
                    Dim msg = String.Format("Set {0}'s {1} to {2}", mtuac.TargetMotor, mtuac.SetActionableName, mtuac.SetPropertyValue)
                    thingsAdded.Add(CreateSteppedRow(stepName, msg))
                End If
                If TypeOf goable Is MotorMethodAction Then
                    Dim mtmac As MotorMethodAction = CType(goable, MotorMethodAction)
                    Dim msg = String.Format("Call {0}'s {1} method", mtmac.TargetMotor, mtmac.SetActionableName)
                    thingsAdded.Add(CreateSteppedRow(stepName, msg))
                End If
                If TypeOf goable Is PlaybackUpdateAction Then
                    Dim plbkuac As PlaybackUpdateAction = CType(goable, PlaybackUpdateAction)
                    Dim msg = String.Format("Set {0}'s {1} to {2}", plbkuac.TargetPlayback, plbkuac.SetActionableName, plbkuac.SetPropertyValue)
                    thingsAdded.Add(CreateSteppedRow(stepName, msg))
                End If
                ' Trigger rows are added in place, so a trigger's description and its fired step's
                ' rows appear directly under this step's other rows.
                If TypeOf goable Is BaseTrigger Then
                    thingsAdded.AddRange(CreateTriggerRows(CType(goable, BaseTrigger)))

                End If

            Next
            Return thingsAdded
        End Function

        ''' <summary>
        ''' Returns a full-width description row for a known trigger type, followed by the rows of
        ''' the step it fires; an unlisted trigger type still gets the fired step's rows.
        ''' </summary>
        Private Function CreateTriggerRows(trigger As BaseTrigger) As List(Of TableRow)
            Dim triggerRows As New List(Of TableRow)

            'Add the trigger information
            If TypeOf trigger Is StateTrigger Then
                Dim st As StateTrigger = CType(trigger, StateTrigger)
                triggerRows.Add(CreateFullWidthPlainRow(String.Format("{0} {1} then triggers {2}", st.WatchGoable, st.WatchState, st.Executee)))
            End If
            If TypeOf trigger Is DelayTrigger Then
                Dim dt As DelayTrigger = CType(trigger, DelayTrigger)
                ' Dividing by 1000 converts milliseconds to seconds as a Double, e.g. 1500 ms
                ' prints as "1.500".
                Dim dlay = dt.DelayMs / 1000
                triggerRows.Add(CreateFullWidthPlainRow(String.Format("{0} starts then triggers {1} after {2} seconds", dt.Executor, dt.Executee, dlay.ToString("F3"))))

            End If
            If TypeOf trigger Is PositionTrigger Then
                Dim pt As PositionTrigger = CType(trigger, PositionTrigger)
                ' The watched position is shown with the motor's unit symbol, e.g. "Lift reaches
                ' 5m then triggers ...".
                triggerRows.Add(CreateFullWidthPlainRow(String.Format("{0} reaches {1}{2} then triggers {3}", pt.Motor, pt.WatchPosition, pt.Motor.Position.Symbol, pt.Executee)))
            End If
            If TypeOf trigger Is FxInputTrigger Then
                Dim ft As FxInputTrigger = CType(trigger, FxInputTrigger)
                triggerRows.Add(CreateFullWidthPlainRow(String.Format("{0} input {1} goes high and then triggers {2}", ft.Fx, ft.WatchInput, ft.Executee)))
            End If

            'Add the rows from the triggered sequence
            If trigger.Executee IsNot Nothing Then
                ' The executee must be a SequenceStep; the recursion into CreateStepRows lets
                ' nested trigger chains print in full.
                triggerRows.AddRange(CreateStepRows(CType(trigger.Executee, SequenceStep)))
            End If
            Return triggerRows
        End Function

        ''' <summary>
        ''' Builds a two-column property table for a motor, with a spike list added only when the
        ''' motor has spikes.
        ''' </summary>
        Private Function CreateMotorTable(motor As Motor) As Table
            Dim newTable = New Table
            newTable.BorderBrush = Brushes.LightGray
            newTable.BorderThickness = New Thickness(1)
            newTable.Padding = New Thickness(2)
            Dim tableBody As New TableRowGroup
            newTable.RowGroups.Add(tableBody)

            With tableBody.Rows
                'Add table header
                .Add(CreateTableHeader(motor.Name, colSpan:=2))
                ' Grey header strip labelling the two columns; the same colour is the
                ' CreateHeaderRow default.
                .Add(CreateHeaderRow({"Property", "Value"}, "#6C757D"))
                .Add(CreatePlainRow(New String() {"IP Address", motor.Connection.Address}))
                .Add(CreatePlainRow(New String() {"Max Fwd Value", motor.Position.MaxForward.ToString("F2")}))
                .Add(CreatePlainRow(New String() {"Min Rev Value", motor.Position.MinReverse.ToString("F2")}))
                .Add(CreatePlainRow(New String() {"Position Scale", motor.Position.Scale.ToString("F2")}))
                .Add(CreatePlainRow(New String() {"Position Units", motor.Position.Units.ToString}))
                .Add(CreatePlainRow(New String() {"Max Speed", motor.Speed.Max.ToString("F2")}))
                .Add(CreatePlainRow(New String() {"Default Speed", motor.Speed.DefaultValue.ToString("F2")}))
                .Add(CreatePlainRow(New String() {"Default Accel", motor.Speed.DefaultAccel.ToString("F2")}))
                .Add(CreatePlainRow(New String() {"Default Decel", motor.Speed.DefaultDecel.ToString("F2")}))
                .Add(CreatePlainRow(New String() {"Forward SLZ Position", motor.Speed.ForwardSLZPosition.ToString("F2")}))
                .Add(CreatePlainRow(New String() {"Forward SLZ Speed", motor.Speed.ForwardSLZSpeed.ToString("F2")}))
                .Add(CreatePlainRow(New String() {"Reverse SLZ Position", motor.Speed.ReverseSLZPosition.ToString("F2")}))
                .Add(CreatePlainRow(New String() {"Reverse SLZ Speed", motor.Speed.ReverseSLZSpeed.ToString("F2")}))
                ' Load cell values use their default ToString, unlike the two-decimal position and
                ' speed values.
                .Add(CreatePlainRow(New String() {"Load Scale", motor.LoadCell.ScalingFactor.ToString}))
                .Add(CreatePlainRow(New String() {"Load Offset", motor.LoadCell.OffsetFactor.ToString}))
                .Add(CreatePlainRow(New String() {"Overweight Threshold", motor.LoadCell.OverweightThreshold.ToString}))
                .Add(CreatePlainRow(New String() {"Underweight Threshold", motor.LoadCell.UnderweightThreshold.ToString}))
                ' Joins major and minor versions with a dot, e.g. 2 and 1 give "2.1".
                .Add(CreatePlainRow(New String() {"Hardware Version", $"{motor.HardwareInfo.MajorHardwareVersion}.{motor.HardwareInfo.MinorHardwareVersion}"}))
                .Add(CreatePlainRow(New String() {"Firmware Version", CStr(motor.HardwareInfo.FirmwareVersion)}))

                ' With no spikes the table ends after the firmware row, with no empty spike
                ' header.
                If motor.Spikes.Count > 0 Then
                    .Add(CreateHeaderRow({"Spike Name", "Spike Position"}, "#6C757D"))
                    ' A copy is sorted so the motor's own collection order is untouched.
                    Dim spikeList As List(Of Spike) = motor.Spikes.ToList()
                    ' String.CompareTo uses the current culture, so names sort alphabetically,
                    ' e.g. "Deck" before "Trim".
                    spikeList.Sort(Function(x, y) x.Name.CompareTo(y.Name))
                    For Each spike In spikeList
                        .Add(CreatePlainRow(New String() {spike.Name, spike.Value.ToString("F2")}))
                    Next
                End If
            End With
            Return newTable
        End Function

        ''' <summary>
        ''' Builds a two-column table listing an Fx unit's address and the names of its four outputs
        ''' and four inputs.
        ''' </summary>
        Private Function CreateFxTable(fx As Fx) As Table
            Dim newTable = New Table
            newTable.BorderBrush = Brushes.LightGray
            newTable.BorderThickness = New Thickness(1)
            newTable.Padding = New Thickness(2)
            Dim tableBody As New TableRowGroup
            newTable.RowGroups.Add(tableBody)

            With tableBody.Rows
                'Add table header
                .Add(CreateTableHeader(fx.Name, colSpan:=2))
                .Add(CreateHeaderRow({"Property", "Value"}, "#6C757D"))
                .Add(CreatePlainRow(New String() {"Stagehand Type", "FX"}))
                .Add(CreatePlainRow(New String() {"IP Address", fx.Connection.Address}))
                .Add(CreatePlainRow(New String() {"Output 1", fx.Output1Name}))
                .Add(CreatePlainRow(New String() {"Output 2", fx.Output2Name}))
                .Add(CreatePlainRow(New String() {"Output 3", fx.Output3Name}))
                .Add(CreatePlainRow(New String() {"Output 4", fx.Output4Name}))
                .Add(CreatePlainRow(New String() {"Input 1", fx.Input1Name}))
                .Add(CreatePlainRow(New String() {"Input 2", fx.Input2Name}))
                .Add(CreatePlainRow(New String() {"Input 3", fx.Input3Name}))
                .Add(CreatePlainRow(New String() {"Input 4", fx.Input4Name}))

            End With

            Return newTable
        End Function

        ''' <summary>
        ''' The header is a single bold 14-point cell spanning all eight grid columns.
        ''' </summary>
        Private Function CreateTableHeader(text As String, colSpan As Integer) As TableRow
            Dim hdrRow = New TableRow
            hdrRow.FontSize = 14
            hdrRow.FontWeight = FontWeights.Bold

            Dim hdrCell = New TableCell
            hdrCell.ColumnSpan = 8
            Dim hdrPara = New Paragraph(New Run(text))
            hdrCell.Blocks.Add(hdrPara)
            hdrRow.Cells.Add(hdrCell)
            Return hdrRow
        End Function

        ''' <summary>
        ''' Each text becomes a bordered cell four columns wide, so the two texts used by every
        ''' caller fill the eight-column grid.
        ''' </summary>
        Private Function CreatePlainRow(texts As String()) As TableRow
            Dim hdrRow = New TableRow
            hdrRow.FontSize = 10

            For Each t As String In texts
                Dim newCell As TableCell = CreatePlainCell(t)
                newCell.ColumnSpan = 4
                hdrRow.Cells.Add(newCell)
            Next

            Return hdrRow
        End Function

        ''' <summary>
        ''' One bordered cell across all eight columns, used for notes and trigger descriptions.
        ''' </summary>
        Private Function CreateFullWidthPlainRow(text As String) As TableRow
            Dim hdrRow = New TableRow
            hdrRow.FontSize = 10

            Dim hdrCell As TableCell = CreateFullWidthPlainCell(text)
            hdrRow.Cells.Add(hdrCell)


            Return hdrRow
        End Function

        ''' <summary>
        ''' The step label takes one column and the message the other seven, filling the
        ''' eight-column grid.
        ''' </summary>
        Private Function CreateSteppedRow(stp As String, msg As String) As TableRow
            Dim hdrRow = New TableRow
            hdrRow.FontSize = 10

            'Add in the step number
            Dim cell1 = CreatePlainCell(stp)
            hdrRow.Cells.Add(cell1)

            'Add the whole row message
            Dim cell2 = CreatePlainCell(msg)
            cell2.ColumnSpan = 7
            hdrRow.Cells.Add(cell2)

            Return hdrRow
        End Function
        ''' <summary>
        ''' Same layout as CreateSteppedRow but takes a ready paragraph, so the border and padding
        ''' of a plain cell are set here by hand.
        ''' </summary>
        Private Function CreateSteppedRowInlines(stp As String, msg As Paragraph) As TableRow
            Dim hdrRow = New TableRow
            hdrRow.FontSize = 10

            'Add in the step number
            Dim cell1 = CreatePlainCell(stp)
            hdrRow.Cells.Add(cell1)

            'Add the whole row message 
            Dim cell2 = New TableCell(msg)
            cell2.ColumnSpan = 7
            cell2.BorderBrush = Brushes.LightGray
            cell2.BorderThickness = New Thickness(1)
            cell2.Padding = New Thickness(1)
            hdrRow.Cells.Add(cell2)

            Return hdrRow
        End Function
        ''' <summary>
        ''' The colour string is parsed by BrushConverter, so names or hex such as "#6C757D" are
        ''' accepted and an unparseable string throws; text is white on that background.
        ''' </summary>
        Private Function CreateHeaderRow(texts As String(), Optional color As String = "#6C757D") As TableRow
            Dim hdrRow = New TableRow
            hdrRow.FontSize = 10
            Dim bc As New BrushConverter()
            Dim brush As Brush = CType(bc.ConvertFromString(color), Brush)
            hdrRow.Background = brush
            hdrRow.Foreground = Brushes.White

            For Each t As String In texts
                Dim newCell As TableCell = CreateHeaderCell(t)
                ' Four columns per cell, as in CreatePlainRow, keeps header and body columns
                ' aligned.
                newCell.ColumnSpan = 4
                hdrRow.Cells.Add(newCell)
            Next

            Return hdrRow
        End Function

        ''' <summary>
        ''' Bordered, lightly padded cell holding one paragraph with the text.
        ''' </summary>
        Private Function CreatePlainCell(text As String) As TableCell
            Dim cell = New TableCell
            cell.BorderBrush = Brushes.LightGray
            cell.BorderThickness = New Thickness(1)
            cell.Padding = New Thickness(1)
            cell.Blocks.Add(New Paragraph(New Run(text)))
            Return cell
        End Function
        Private Function CreateFullWidthPlainCell(text As String) As TableCell
            Dim cell = CreatePlainCell(text)
            cell.ColumnSpan = 8
            Return cell
        End Function

        ''' <summary>
        ''' Header cells have padding but no border, so the row background reads as one solid strip.
        ''' </summary>
        Private Function CreateHeaderCell(text As String) As TableCell
            Dim cell = New TableCell

            cell.Padding = New Thickness(1)
            cell.Blocks.Add(New Paragraph(New Run(text)))
            Return cell
        End Function

#Region "PAGE NUMBER SHIT"

        ''' <summary>
        ''' Gets a writer and printable area from the print dialog, paginates the document to fit
        ''' inside the margins, and writes a fixed document with footers.
        ''' </summary>
        Private Sub PrintFlowDocWithPageNumbers(ByVal doc As FlowDocument)
            ' Get PrintDocumentImageableArea and XpsDocumentWriter from
            ' PrintQueue
            Dim idArea As PrintDocumentImageableArea = Nothing
            ' CreateXpsDocumentWriter shows the print dialog and fills idArea with the chosen
            ' printer's imageable area; it returns Nothing when the dialog is cancelled.
            Dim xpsdWriter As System.Windows.Xps.XpsDocumentWriter = PrintQueue.CreateXpsDocumentWriter(idArea)
            ' On cancel nothing is printed and idArea stays Nothing, so the return must come
            ' before idArea is read.
            If xpsdWriter Is Nothing Then Return

            ' Set the Column Width
            doc.ColumnWidth = idArea.ExtentWidth

            ' Get the DocumentPaginator
            Dim paginator As DocumentPaginator = CType(doc, IDocumentPaginatorSource).DocumentPaginator

            ' Set margin to page
            paginator.PageSize = New Size(idArea.ExtentWidth - (PRINT_MARGIN * 2),
                                           idArea.ExtentHeight - (PRINT_MARGIN * 2))
            ' Try pagination
            If Not paginator.IsPageCountValid Then
                ' The page size is the imageable extent less PRINT_MARGIN on each side, e.g. 720
                ' by 960 becomes 620 by 860, and ColumnWidth at the full width keeps one column;
                ' computing the count lays out the document so PageCount is ready for
                ' BuildFixedDocument.
                paginator.ComputePageCount()
            End If

            ' Use this fixeddoc to combine the flowdoc and page number later
            Dim combineFixedDoc As FixedDocument =
                BuildFixedDocument(doc, idArea, paginator, PRINT_MARGIN)

            ' Send content to the printer
            xpsdWriter.Write(combineFixedDoc)
        End Sub
        ''' <summary>
        ''' For each paginated page, draws the footer and the page body onto a Canvas, wraps it in a
        ''' FixedPage sized to the paper, and appends it; headerFooterHeight receives PRINT_MARGIN.
        ''' </summary>
        Private Function BuildFixedDocument(ByVal flowDoc As FlowDocument, ByVal area As PrintDocumentImageableArea,
                                       ByVal paginator As DocumentPaginator, ByVal headerFooterHeight As Integer) As FixedDocument
            Dim outputFixedDoc = New FixedDocument()
            Try
                ' If assigning the derived name throws, the document is named "Untitled".
                outputFixedDoc.Name = GetDocumentName()
            Catch ex As Exception
                outputFixedDoc.Name = "Untitled"
            End Try

            ' Pages run from 0 to PageCount - 1; a zero page count yields an empty document.
            For pageNum As Integer = 0 To paginator.PageCount - 1
                Dim pageCanvas = New Canvas()

                ' create a page with page number
                AddHeaderAndFooter(flowDoc, area, paginator, headerFooterHeight, pageNum, pageCanvas)

                ' put the flow document content to the fixed page
                AddPageBody(paginator, headerFooterHeight, pageNum, pageCanvas)

                ' add the page to the fixed document
                AddPageToDocument(area, outputFixedDoc, pageCanvas)
            Next
            Return outputFixedDoc
        End Function

        Private Function GetDocumentName() As String
            Try
                ' Keeps the text before the first dot and swaps spaces for underscores, e.g. "Act
                ' 1.v2.smk" gives "Act_1".
                Return New FileInfo(_show.FileName).Name.Split("."c)(0).Replace(" ", "_")
            Catch ex As Exception
                Return "Untitled"
            End Try
        End Function
        ''' <summary>
        ''' Adds a centred footer with version, show file name and page number to every page except
        ''' the first, which is the title page.
        ''' </summary>
        Private Sub AddHeaderAndFooter(ByVal flowDoc As FlowDocument, area As PrintDocumentImageableArea,
                                       ByVal paginator As DocumentPaginator, ByVal headerFooterHeight As Integer,
                                       ByVal pageNo As Integer, ByVal pageCanvas As Canvas)

            ' create the page number text block
            If pageNo <> 0 Then

                Dim showNameText As String
                Try
                    showNameText = New FileInfo(_show.FileName).Name
                Catch ex As Exception
                    showNameText = "Untitled"
                End Try

                Dim pageNumberTextBlock = New TextBlock()
                ' pageNo is zero-based, so the second page reads "Page 2 of N".
                pageNumberTextBlock.Text = "Spikemark " & My.Application.Info.Version.ToString & " || " & showNameText & " || Page " & (pageNo + 1) & " of " & paginator.PageCount
                pageNumberTextBlock.TextAlignment = TextAlignment.Center
                pageNumberTextBlock.Foreground = Brushes.Black
                ' Page width plus both margins equals the full imageable width, so the text
                ' centres across the whole printable area.
                pageNumberTextBlock.Width = paginator.PageSize.Width + PRINT_MARGIN * 2
                ' add page number to the page
                Canvas.SetTop(pageNumberTextBlock, area.ExtentHeight - headerFooterHeight)
                pageCanvas.Children.Add(pageNumberTextBlock)
            End If
        End Sub

        ''' <summary>
        ''' Puts a DocumentPageView showing one paginated page onto the canvas, offset by the margin
        ''' from the top and by headeFooterHeight from the left.
        ''' </summary>
        Private Sub AddPageBody(ByVal paginator As DocumentPaginator,
                                ByVal headeFooterHeight As Integer, ByVal pageNo As Integer,
                                ByVal pageCanvas As Canvas)

            ' add page content to page canvas
            Dim contentPage = New DocumentPageView()
            contentPage.DocumentPaginator = paginator
            ' PageNumber is zero-based, matching the loop index in BuildFixedDocument.
            contentPage.PageNumber = pageNo
            Canvas.SetTop(contentPage, PRINT_MARGIN)
            Canvas.SetLeft(contentPage, headeFooterHeight)
            pageCanvas.Children.Add(contentPage)
        End Sub

        ''' <summary>
        ''' Wraps the page canvas in a FixedPage the size of the paper and appends it to the output
        ''' document.
        ''' </summary>
        Private Sub AddPageToDocument(ByVal area As PrintDocumentImageableArea,
                                      ByVal outputFixedDoc As FixedDocument, ByVal pageCanvas As Canvas)

            ' create final page
            Dim finalPage = New FixedPage()
            ' The page uses the full media size, so canvas offsets are measured from the paper's
            ' top-left corner.
            finalPage.Width = area.MediaSizeWidth
            finalPage.Height = area.MediaSizeHeight

            ' add content and header+footer(page number) to the final page
            finalPage.Children.Add(pageCanvas)

            ' create page content and add final page to the fixeddoc
            Dim pageContent = New PageContent()
            ' IAddChild is the route by which the FixedPage becomes the content of the
            ' PageContent.
            CType(pageContent, System.Windows.Markup.IAddChild).AddChild(finalPage)

            ' add page to the fixeddoc
            outputFixedDoc.Pages.Add(pageContent)
        End Sub
#End Region

#End Region

        ''' <summary>
        ''' Returns a fixed label that differs from the "Print Show" Name.
        ''' </summary>
        Public Overrides Function ToString() As String
            Return "Print Command"
        End Function
    End Class

End Namespace
