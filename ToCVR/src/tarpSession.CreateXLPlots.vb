' Builds one Excel chart sheet for each entry in tarpPlots and draws XY scatter lines from
' worksheet ranges described by tarpDataSets. For each plot, a first pass over the requested
' series finds the time span of each source's last cycle and the primary-Y extremes, then rounds
' them outward into axis limits. A second pass deletes any series already on the chart, matches
' each requested node, group or parameter to a data set, and adds one series pointing at the
' last-cycle rows or columns. A later pass applies the same matching rules in the same order, so
' its running counter lands on the same chart series; it moves series to the secondary axis and
' places sparse markers. Axes, title, legend and plot-area layout come last, and every step writes
' a timestamped checkpoint to LogStream that the error handler reports.
Imports ToCVR.ToCUtilities
Imports ToCVR.PublicDeclarations
Imports ToCVR.PublicMath
Imports ToCVR.CustomIO
Imports ToCVR.DialogExtensions
Imports Excel = Microsoft.Office.Interop.Excel
Imports Office = Microsoft.Office.Core
Partial Public Class tarpSession
    Inherits Control

    ''' <summary>
    ''' XLBook receives the new chart sheets. ColumnNumberHeadersIncluded shifts every referenced
    ''' row and column by one. FormOutput drives Status and Progress, so both must be supplied when
    ''' it is True. LeftColumnCount plus 2 is added to each cycle index to reach the data cells.
    ''' Errors do not propagate: they are shown, logged and flagged through ErrorEncountered.
    ''' </summary>
    Public Sub CreateXLPlots(ByRef XLBook As Excel.Workbook, _
                    Optional ByVal ColumnNumberHeadersIncluded As Boolean = False, _
                    Optional ByVal FormOutput As Boolean = False, _
                    Optional ByVal Status As StatusBar = Nothing, _
                    Optional ByVal Progress As ProgressBar = Nothing, _
                    Optional ByVal LeftColumnCount As Integer = 3)
        ' Any runtime error jumps to MyErrorHandler, which does not resume, so the remaining plots
        ' are abandoned.
        On Error GoTo MyErrorHandler

        Dim LeftHeaderCount As Byte
        ' Late-bound holder for the current chart series; near the end it is reused as an integer
        ' counter of legend entries per row.
        Dim Loc As Object
        Dim FoundDataSet As Boolean
        Dim FoundSeries As Boolean
        Dim SeriesIndex As Integer
        Dim NodeIndex As Integer
        ' Flat position across output nodes, local groups and local parameters; once a match is
        ' found it may be replaced by the sheet offset from OutputNodeIndexes.
        Dim NodeXLIndex As Long
        Dim ParamIndex As Integer
        ' Running extremes for the primary Y axis, gathered from precomputed last-cycle minima and
        ' maxima and then rounded outward.
        Dim PrimYMin As Single
        Dim PrimYMax As Single
        Dim XMin As Single
        Dim XMax As Single
        Dim SecondaryPlot As Boolean
        Dim SecondaryYTitle As String
        Dim PrimaryYTitle As String
        Dim XTitle As String
        Dim TempString As String
        Dim XMajor As Single
        Dim XMinor As Single

        Dim ii As Integer
        ' Counts series actually added to the chart, so SeriesCollection(SeriesCount) is the
        ' series just created or, in the later pass, the matching one.
        Dim SeriesCount As Integer
        Dim PlotIndex As Integer
        Dim GroupIndex As Integer
        Dim PtIndex As Integer
        Dim LineTypeIndex As Integer
        Dim XLIndex As Integer

        Dim MyChart As Excel.Chart

        Dim LastString As String
        ' LastString always holds the latest checkpoint so the error handler can report how far
        ' the run got.
        LastString = Format(Now(), "hh:mm:ss") & ": Creating Plots"
        LogStream.WriteLine(LastString)
        If tarpPreference.DebugPlot Then MsgBox(LastString)

        ' LeftHeaderCount is 1 or 0 and is added to every X and Y row or column number in the
        ' range formulas below.
        If ColumnNumberHeadersIncluded Then
            LeftHeaderCount = 1
        Else
            LeftHeaderCount = 0
        End If
        ' Progress is dereferenced without a check, so it must not be Nothing when FormOutput is
        ' True.
        If FormOutput Then
            Progress.Visible = True
        End If

        ' Each plot is fully built before the next one starts; cancellation or an error ends the
        ' loop early.
        For PlotIndex = 0 To tarpPlots.Count - 1

            If FormOutput Then
                Status.Panels(0).Text = "Creating Plots" & " " & "(" & tarpPlots(PlotIndex).SheetName & ")"
                ' Progress sits at the midpoint of the current plot. With 4 plots, plot 0 gives
                ' 0.5/4*100 = 12.5, which the Integer Value property rounds to 12.
                Progress.Value = (PlotIndex + 0.5) / tarpPlots.Count * 100
                Status.Panels(2).Text = Progress.Value.ToString & "%"
                ' DoEvents lets the form repaint and process a cancel click that clears IsRunning;
                ' the check right after it stops the run before another sheet is added.
                Application.DoEvents()
                If Not IsRunning Then
                    If Not IsNothing(LogStream) Then
                        LogStream.WriteLine("User Cancelled operation")
                    End If
                    Exit For
                End If
            End If

            LastString = Format(Now(), "hh:mm:ss") & ": Adding Sheet " & tarpPlots(PlotIndex).SheetName
            LogStream.WriteLine(LastString)
            If tarpPreference.DebugPlot Then MsgBox(LastString)

            ' A fresh chart sheet is added for every plot. It is renamed or moved to the plot's
            ' sheet name further down.
            MyChart = XLBook.Charts.Add()

            LastString = Format(Now(), "hh:mm:ss") & ": Sheet " & tarpPlots(PlotIndex).SheetName & " added"
            LogStream.WriteLine(LastString)
            If tarpPreference.DebugPlot Then MsgBox(LastString)

            ' Per-plot accumulators are reset here. The ±1e10 sentinels are replaced by the first
            ' series scanned and stay unchanged if no series contributes.
            SecondaryPlot = False
            XTitle = ""
            PrimaryYTitle = ""
            SecondaryYTitle = ""

            PrimYMax = -10 ^ 10
            PrimYMin = 10 ^ 10
            XMax = -10 ^ 10
            XMin = 10 ^ 10

            ' The first pass only measures. SeriesData is read from index 1, and this pass
            ' collects the X span and primary Y extremes without drawing anything.
            For SeriesIndex = 1 To tarpPlots(PlotIndex).SeriesData.GetUpperBound(0)
                ' Here tarpDataSets is indexed by the source sheet name.
                With tarpDataSets(tarpPlots(PlotIndex).SeriesData(SeriesIndex).SourceSheetName)
                    ' The X bounds are the times at LastCycleStart and LastCycleEnd, multiplied by
                    ' the ConversionArray time factor when the source and target time units
                    ' differ. The comparison and the stored value use the same converted number;
                    ' for example, a factor of 0.5 turns a start time of 100 into 50.
                    If CDbl(.TimeSteps(.LastCycleStart)) * If(.ConvertTimeFrom <> .ConvertTimeTo, CDbl(.ConversionArray(0, .ConvertTimeFrom, .ConvertTimeTo, 0)), 1.0) < XMin Then
                        XMin = .TimeSteps(.LastCycleStart)
                        If .ConvertTimeFrom <> .ConvertTimeTo Then
                            XMin = XMin * .ConversionArray(0, .ConvertTimeFrom, .ConvertTimeTo, 0)
                        End If
                    End If
                    If CDbl(.TimeSteps(.LastCycleEnd)) * If(.ConvertTimeFrom <> .ConvertTimeTo, CDbl(.ConversionArray(0, .ConvertTimeFrom, .ConvertTimeTo, 0)), 1.0) > XMax Then
                        XMax = .TimeSteps(.LastCycleEnd)
                        If .ConvertTimeFrom <> .ConvertTimeTo Then
                            XMax = XMax * .ConversionArray(0, .ConvertTimeFrom, .ConvertTimeTo, 0)
                        End If
                    End If
                    ' GetNodeIndex returns -1 when NodeNo is not an output node. The name is then
                    ' looked up among local groups and, failing that, local parameters, and each
                    ' source supplies its own last-cycle min and max.
                    NodeIndex = .GetNodeIndex(tarpPlots(PlotIndex).SeriesData(SeriesIndex).NodeNo)
                    If NodeIndex <> -1 Then
                        ' These last-cycle extremes are used as stored, without the time
                        ' conversion applied to X.
                        If .MinOverLastCycle(NodeIndex) < PrimYMin Then
                            PrimYMin = .MinOverLastCycle(NodeIndex)
                        End If
                        If .MaxOverLastCycle(NodeIndex) > PrimYMax Then
                            PrimYMax = .MaxOverLastCycle(NodeIndex)
                        End If
                    Else
                        ' Group entries may carry leading spaces, so only the list side is trimmed
                        ' before the case-insensitive match.
                        For ParamIndex = 0 To .LocalGroupList.GetUpperBound(0)
                            If Not IsNothing(.LocalGroupList(ParamIndex)) AndAlso _
                            .LocalGroupList(ParamIndex).ToUpper.Trim = tarpPlots(PlotIndex).SeriesData(SeriesIndex).NodeNo.ToUpper Then
                                If .LocalGroupMinOverLastCycle(ParamIndex) < PrimYMin Then
                                    PrimYMin = .LocalGroupMinOverLastCycle(ParamIndex)
                                End If
                                If .LocalGroupMaxOverLastCycle(ParamIndex) > PrimYMax Then
                                    PrimYMax = .LocalGroupMaxOverLastCycle(ParamIndex)
                                End If
                                Exit For
                            End If
                        Next
                        ' ParamIndex equals the upper bound plus one only when the group loop ran
                        ' to completion without Exit For, meaning no group matched.
                        If ParamIndex = .LocalGroupList.GetUpperBound(0) + 1 Then
                            For ParamIndex = 0 To .LocalParameterList.GetUpperBound(0)
                                If Not IsNothing(.LocalParameterList(ParamIndex)) AndAlso _
                                .LocalParameterList(ParamIndex).ToUpper = tarpPlots(PlotIndex).SeriesData(SeriesIndex).NodeNo.ToUpper Then
                                    If .LocalParamMinOverLastCycle(ParamIndex) < PrimYMin Then
                                        PrimYMin = .LocalParamMinOverLastCycle(ParamIndex)
                                    End If
                                    If .LocalParamMaxOverLastCycle(ParamIndex) > PrimYMax Then
                                        PrimYMax = .LocalParamMaxOverLastCycle(ParamIndex)
                                    End If
                                    Exit For
                                End If
                            Next
                        End If
                    End If
                End With
            Next

            ' These are working copies. Adjusting XMajor and XMinor below changes only this
            ' chart's gridlines, not the stored plot settings.
            XMajor = tarpPlots(PlotIndex).XAxis.MajorDivision
            XMinor = tarpPlots(PlotIndex).XAxis.MinorDivision

            ' X limits snap outward to multiples of a step, and the maximum always gains one step
            ' above its floor. For example, with a span over 5000, XMin 120, XMax 7300 and XMajor
            ' 2000, XMax becomes (3+1)*2000 = 8000 and XMin becomes 0. With XMajor at 1000 or
            ' less, the step is 1000 instead.
            If XMax - XMin > 5000 Then
                If XMajor > 1000 Then
                    XMax = (Int(XMax / XMajor) + 1) * XMajor
                    XMin = Int(XMin / XMajor) * XMajor
                Else
                    XMax = (Int(XMax / 1000.0) + 1) * 1000
                    XMin = Int(XMin / 1000.0) * 1000
                End If
                ' Wide spans force a major unit of at least 500. A minor unit above 10, where 50
                ' times it exceeds 500, is reset to 100.
                If XMajor < 500 Then
                    XMajor = 500
                    If XMinor * 50 > XMajor Then
                        XMinor = 100
                    End If
                End If
            Else
                ' Spans under 1 snap to 0.1 unless the major unit is already finer. For example,
                ' with XMin 0.23, XMax 0.87 and XMajor 1, XMax becomes (8+1)*0.1 = 0.9 and XMin
                ' becomes 2*0.1 = 0.2. XMajor stays 1 because the reset below needs it to be
                ' greater than 1.
                If XMax - XMin < 1 Then
                    If XMajor < 0.1 Then
                        XMax = (Int(XMax / XMajor) + 1) * XMajor
                        XMin = Int(XMin / XMajor) * XMajor
                    Else
                        XMax = (Int(XMax / 0.1) + 1) * 0.1
                        XMin = Int(XMin / 0.1) * 0.1
                    End If
                    If XMajor > 1 Then
                        XMajor = 0.1
                        If XMinor * 10 > XMajor Then
                            XMinor = 0.02
                        End If
                    End If
                Else
                    ' When the span is smaller than the configured major unit, a unit is picked by
                    ' the size of the span. For example, with XMin 0, XMax 50 and XMajor 100, the
                    ' span of 50 is over 10, giving XMajor 1 and XMinor 0.2.
                    If XMax - XMin < XMajor Then
                        If XMax - XMin > 1000 Then
                            XMajor = 100
                            XMinor = 20
                        Else
                            If XMax - XMin > 100 Then
                                XMajor = 10
                                XMinor = 2
                            Else
                                If XMax - XMin > 10 Then
                                    XMajor = 1
                                    XMinor = 0.2
                                Else
                                    If XMax - XMin > 1 Then
                                        XMajor = 0.1
                                        XMinor = 0.02
                                    End If
                                End If
                            End If
                        End If
                    End If
                    ' Both ends snap to the chosen unit, and the maximum gains an extra unit even
                    ' when it already lies on a multiple. In the example above, XMax becomes 51
                    ' and XMin stays 0.
                    XMax = (Int(XMax / XMajor) + 1) * XMajor
                    XMin = Int(XMin / XMajor) * XMajor
                End If
            End If

            ' Primary Y limits use YAxisPrimary.MajorDivision in the same way. The minimum is
            ' pushed one unit lower when it already sits exactly on a multiple. Spans over 100
            ' with a division under 10 snap to that division.
            If PrimYMax - PrimYMin > 100 Then
                If tarpPlots(PlotIndex).YAxisPrimary.MajorDivision < 10 Then
                    PrimYMax = (Int(PrimYMax / tarpPlots(PlotIndex).YAxisPrimary.MajorDivision) + 1) * _
                    tarpPlots(PlotIndex).YAxisPrimary.MajorDivision
                    If PrimYMin = Int(PrimYMin / tarpPlots(PlotIndex).YAxisPrimary.MajorDivision) * tarpPlots(PlotIndex).YAxisPrimary.MajorDivision Then
                        PrimYMin = (Int(PrimYMin / tarpPlots(PlotIndex).YAxisPrimary.MajorDivision) - 1) * tarpPlots(PlotIndex).YAxisPrimary.MajorDivision
                    Else
                        PrimYMin = Int(PrimYMin / tarpPlots(PlotIndex).YAxisPrimary.MajorDivision) * tarpPlots(PlotIndex).YAxisPrimary.MajorDivision
                    End If
                Else
                    ' For spans over 100 with a division of 10 or more, limits snap to 10. For
                    ' example, PrimYMin -37 and PrimYMax 212 give PrimYMax = (21+1)*10 = 220 and
                    ' PrimYMin = (Int(-3.7)-1)*10 = -50, because Int rounds toward negative
                    ' infinity.
                    PrimYMax = (Int((PrimYMax) / 10.0) + 1) * 10
                    ' Any nonzero minimum drops a further 10, even from a multiple (20 becomes
                    ' 10); only zero stays put.
                    If PrimYMin <> 0 Then
                        PrimYMin = (Int(PrimYMin / 10.0) - 1) * 10
                    Else
                        PrimYMin = Int(PrimYMin / 10.0) * 10
                    End If
                End If
            Else
                ' Spans under 5 snap to the major division if it exceeds 1, otherwise to whole
                ' units. For example, PrimYMin 20.3, PrimYMax 22.1 and division 0.5 give PrimYMax
                ' 23 and PrimYMin 20, while a minimum of exactly 20 would become 19.
                If PrimYMax - PrimYMin < 5 Then
                    If tarpPlots(PlotIndex).YAxisPrimary.MajorDivision > 1 Then
                        PrimYMax = (Int(PrimYMax / tarpPlots(PlotIndex).YAxisPrimary.MajorDivision) + 1) * tarpPlots(PlotIndex).YAxisPrimary.MajorDivision
                        If PrimYMin = Int(PrimYMin / tarpPlots(PlotIndex).YAxisPrimary.MajorDivision) * tarpPlots(PlotIndex).YAxisPrimary.MajorDivision Then
                            PrimYMin = (Int(PrimYMin / tarpPlots(PlotIndex).YAxisPrimary.MajorDivision) - 1) * tarpPlots(PlotIndex).YAxisPrimary.MajorDivision
                        Else
                            PrimYMin = Int(PrimYMin / tarpPlots(PlotIndex).YAxisPrimary.MajorDivision) * tarpPlots(PlotIndex).YAxisPrimary.MajorDivision
                        End If
                    Else
                        PrimYMax = (Int((PrimYMax) / 1.0) + 1) * 1
                        If PrimYMin = Int(PrimYMin / 1.0) * 1 Then
                            PrimYMin = (Int(PrimYMin / 1.0) - 1) * 1
                        Else
                            PrimYMin = Int(PrimYMin / 1.0) * 1
                        End If
                    End If
                Else
                    ' Spans from 5 to 100 snap to the configured major division, with the same
                    ' extra step down for a minimum already on a multiple.
                    PrimYMax = (Int(PrimYMax / tarpPlots(PlotIndex).YAxisPrimary.MajorDivision) + 1) * tarpPlots(PlotIndex).YAxisPrimary.MajorDivision
                    If PrimYMin = Int(PrimYMin / tarpPlots(PlotIndex).YAxisPrimary.MajorDivision) * tarpPlots(PlotIndex).YAxisPrimary.MajorDivision Then
                        PrimYMin = (Int(PrimYMin / tarpPlots(PlotIndex).YAxisPrimary.MajorDivision) - 1) * tarpPlots(PlotIndex).YAxisPrimary.MajorDivision
                    Else
                        PrimYMin = Int(PrimYMin / tarpPlots(PlotIndex).YAxisPrimary.MajorDivision) * tarpPlots(PlotIndex).YAxisPrimary.MajorDivision
                    End If
                End If
            End If

            With MyChart
                ' Lines without markers are the base style; markers are added per series or per
                ' point later.
                .ChartType = Excel.XlChartType.xlXYScatterLinesNoMarkers
                ' Location with a new-sheet target moves the chart onto a sheet named after the
                ' plot. This is skipped when the added chart already has that name, ignoring case.
                If MyChart.Name.ToUpper <> tarpPlots(PlotIndex).SheetName.ToUpper Then
                    .Location(Excel.XlChartLocation.xlLocationAsNewSheet, tarpPlots(PlotIndex).SheetName)
                End If
            End With

            LastString = Format(Now(), "hh:mm:ss") & ": Deleting Existing Series"
            LogStream.WriteLine(LastString)
            If tarpPreference.DebugPlot Then MsgBox(LastString)
            ' The count is read once when the loop starts. The first item is deleted each time
            ' because the collection renumbers after every delete.
            For SeriesIndex = 1 To MyChart.SeriesCollection.count
                MyChart.SeriesCollection(1).delete()
            Next

            ' The counter restarts for each plot, matching the empty series collection left by the
            ' deletions above.
            SeriesCount = 0

            ' The second pass matches each requested series to its data set and node and adds it
            ' to the chart.
            For SeriesIndex = 1 To tarpPlots(PlotIndex).SeriesData.GetUpperBound(0)

                FoundDataSet = False

                LastString = Format(Now(), "hh:mm:ss") & _
                        ": Searching for specified DataSet for series " & _
                        SeriesIndex & " (" & _
                        tarpPlots(PlotIndex).SeriesData(SeriesIndex).SourceSheetName & _
                        ")"
                LogStream.WriteLine(LastString)
                If tarpPreference.DebugPlot Then MsgBox(LastString)

                ' Data sets are matched here by ordinary string equality on SheetName.
                For ii = 0 To tarpDataSets.Count - 1
                    If tarpDataSets(ii).SheetName = tarpPlots(PlotIndex).SeriesData(SeriesIndex).SourceSheetName Then
                        ' NodeXLIndex walks one flat index across three lists: outputs, then local
                        ' groups, then local parameters. With upper bounds 2, 1 and 3 it runs from
                        ' 0 to 8. Positions 0–2 are outputs, 3–4 are groups (index minus 3) and
                        ' 5–8 are parameters (index minus 5).
                        For NodeXLIndex = 0 To (tarpDataSets(ii).OutputNodeList.GetUpperBound(0) + tarpDataSets(ii).LocalGroupList.GetUpperBound(0) + tarpDataSets(ii).LocalParameterList.GetUpperBound(0) + 2)
                            FoundSeries = False

                            LastString = Format(Now(), "hh:mm:ss") & _
                                    ": Searching for specified Node series " & _
                                    SeriesIndex & " (" & _
                                    tarpPlots(PlotIndex).SeriesData(SeriesIndex).NodeNo & _
                                    ")"
                            LogStream.WriteLine(LastString)
                            If tarpPreference.DebugPlot Then MsgBox(LastString)

                            If NodeXLIndex <= UBound(tarpDataSets(ii).OutputNodeList) Then
                                If tarpDataSets(ii).OutputNodeList(NodeXLIndex).ToUpper = tarpPlots(PlotIndex).SeriesData(SeriesIndex).NodeNo.ToUpper Then
                                    FoundSeries = True
                                End If
                                ' An output entry stored with a leading minus sign also matches
                                ' the node number.
                                If tarpDataSets(ii).OutputNodeList(NodeXLIndex).ToUpper = "-" & tarpPlots(PlotIndex).SeriesData(SeriesIndex).NodeNo.ToUpper Then
                                    FoundSeries = True
                                End If
                            Else
                                If NodeXLIndex <= UBound(tarpDataSets(ii).OutputNodeList) + UBound(tarpDataSets(ii).LocalGroupList) + 1 Then
                                    ' A group matches only if its trimmed entry equals NodeNo and
                                    ' the untrimmed entry equals a known group's name indented by
                                    ' two spaces per level above 1. For example, a level-3 group
                                    ' ABC must appear as four spaces followed by ABC.
                                    If Trim(tarpDataSets(ii).LocalGroupList(NodeXLIndex - _
                                    UBound(tarpDataSets(ii).OutputNodeList) - 1)).ToUpper = _
                                    tarpPlots(PlotIndex).SeriesData(SeriesIndex).NodeNo.ToUpper Then
                                        For GroupIndex = 0 To tarpGroups.Count - 1
                                            If tarpDataSets(ii).LocalGroupList(NodeXLIndex - _
                                            UBound(tarpDataSets(ii).OutputNodeList) - 1).ToUpper = String.Concat(Space((tarpGroups(GroupIndex).GroupLevel - 1) * 2), _
                                            tarpGroups(GroupIndex).GroupName.ToUpper) Then
                                                FoundSeries = True
                                                Exit For
                                            End If
                                        Next
                                    End If
                                Else
                                    ' The comparison uses only NodeXLIndex. This loop therefore
                                    ' finds a match when the parameter entry equals NodeNo and
                                    ' tarpParameters has at least one member.
                                    For ParamIndex = 0 To tarpParameters.Count - 1
                                        If Not IsNothing(tarpDataSets(ii).LocalParameterList(NodeXLIndex - UBound(tarpDataSets(ii).OutputNodeList) - UBound(tarpDataSets(ii).LocalGroupList) - 2)) AndAlso _
                                        tarpDataSets(ii).LocalParameterList(NodeXLIndex - UBound(tarpDataSets(ii).OutputNodeList) - UBound(tarpDataSets(ii).LocalGroupList) - 2).ToUpper = tarpPlots(PlotIndex).SeriesData(SeriesIndex).NodeNo.ToUpper Then
                                            FoundSeries = True
                                            Exit For
                                        End If
                                    Next
                                End If
                            End If

                            If FoundSeries Then

                                LastString = Format(Now(), "hh:mm:ss") & ": Node and DataSet were found"
                                LogStream.WriteLine(LastString)
                                If tarpPreference.DebugPlot Then MsgBox(LastString)

                                ' For output nodes, OutputNodeIndexes converts the list position
                                ' into the row or column offset used in the range formulas.
                                ' Overwriting the loop variable does not disturb the scan because
                                ' FoundDataSet is set below and the loop exits before the next
                                ' step.
                                If NodeXLIndex < tarpDataSets(ii).OutputNodeIndexes.GetUpperBound(0) Then
                                    NodeXLIndex = tarpDataSets(ii).OutputNodeIndexes(NodeXLIndex)
                                End If
                                ' SecondaryPlot latches True once any found series asks for the
                                ' secondary axis. It later decides whether that axis is formatted
                                ' and how wide the plot area is.
                                If Not SecondaryPlot Then
                                    If Not tarpPlots(PlotIndex).SeriesData(SeriesIndex).PrimaryAxis Then
                                        SecondaryPlot = True
                                    End If
                                End If

                                LastString = Format(Now(), "hh:mm:ss") & ": Defining Axis Titles"
                                LogStream.WriteLine(LastString)
                                If tarpPreference.DebugPlot Then MsgBox(LastString)

                                ' Axis titles collect each distinct unit label once, joined by "
                                ' or ". For example, two sources in different time units give a
                                ' title such as "Time (s) or Time (min)".
                                TempString = "Time (" & tarpDataSets(ii).ConversionUnits(0, tarpDataSets(ii).ConvertTimeTo) & ")"
                                If InStr(1, XTitle, TempString) = 0 Then
                                    XTitle = String.Concat(XTitle, CStr(IIf(XTitle <> "", " or ", "")), TempString)
                                End If

                                ' The Y label follows the source parameter. T gives temperature,
                                ' names starting with Q give heat (or heat flux for TSS sources
                                ' with a second conversion), and names starting with G give
                                ' conductance. The first index of ConversionUnits selects which
                                ' unit list applies.
                                If tarpDataSets(ii).SourceParameter = "T" Then
                                    TempString = "Temp (" & tarpDataSets(ii).ConversionUnits(1, tarpDataSets(ii).ConvertParam1To) & ")"
                                Else
                                    If tarpDataSets(ii).SourceParameter Like "Q*" Then
                                        If tarpDataSets(ii).SourceFormat = "TSS" And tarpDataSets(ii).ConvertParam2From <> -1 Then
                                            TempString = "Heat Flux(" & tarpDataSets(ii).ConversionUnits(2, tarpDataSets(ii).ConvertParam1To) & "/" & tarpDataSets(ii).ConversionUnits(4, tarpDataSets(ii).ConvertParam2To) & ")"
                                        Else
                                            TempString = "Heat (" & tarpDataSets(ii).ConversionUnits(2, tarpDataSets(ii).ConvertParam1To) & ")"
                                        End If
                                    Else
                                        If tarpDataSets(ii).SourceParameter Like "G*" Then
                                            TempString = "Lin Cond (" & tarpDataSets(ii).ConversionUnits(2, tarpDataSets(ii).ConvertParam1To) & ") or Rad Cond (" & tarpDataSets(ii).ConversionUnits(3, tarpDataSets(ii).ConvertParam2To) & ")"
                                        End If
                                    End If
                                End If
                                ' Each series adds its label only to the title of the axis it is
                                ' plotted on.
                                If tarpPlots(PlotIndex).SeriesData(SeriesIndex).PrimaryAxis Then
                                    If InStr(1, PrimaryYTitle, TempString) = 0 Then
                                        PrimaryYTitle = String.Concat(PrimaryYTitle, CStr(IIf(PrimaryYTitle <> "", " or ", "")), TempString)
                                    End If
                                Else
                                    If InStr(1, SecondaryYTitle, TempString) = 0 Then
                                        SecondaryYTitle = String.Concat(SecondaryYTitle, CStr(IIf(SecondaryYTitle <> "", " or ", "")), TempString)
                                    End If
                                End If

                                SeriesCount = SeriesCount + 1

                                LastString = Format(Now(), "hh:mm:ss") & ": Adding Series " & CStr(SeriesIndex)
                                LogStream.WriteLine(LastString)
                                If tarpPreference.DebugPlot Then MsgBox(LastString)
                                ' NewSeries appends at the end of the collection, which after the
                                ' deletions above makes its index equal SeriesCount.
                                MyChart.SeriesCollection.NewSeries()

                                LastString = Format(Now(), "hh:mm:ss") & ": Series " & CStr(SeriesIndex) & " added"
                                LogStream.WriteLine(LastString)
                                If tarpPreference.DebugPlot Then MsgBox(LastString)

                                Loc = MyChart.SeriesCollection(SeriesCount)
                                ' Label precedence is explicit LabelText first. Next comes the
                                ' description for NodeNo, when UseDescriptionsAsLabels is on and
                                ' BinarySearch finds it (a result other than -1). Otherwise the
                                ' label is SheetName:NodeNo.
                                If tarpPlots(PlotIndex).SeriesData(SeriesIndex).LabelText = "" Then
                                    If tarpPlots(PlotIndex).UseDescriptionsAsLabels Then
                                        If BinarySearch(tarpPlots(PlotIndex).SeriesData(SeriesIndex).NodeNo, AdditionalFiles.DescriptionNodes, 0, -1, 0) = -1 Then
                                            Loc.Name = String.Concat(tarpPlots(PlotIndex).SeriesData(SeriesIndex).SourceSheetName, _
                                            ":", tarpPlots(PlotIndex).SeriesData(SeriesIndex).NodeNo)
                                        Else
                                            Loc.Name = AdditionalFiles.DescriptionValues(BinarySearch(tarpPlots(PlotIndex).SeriesData(SeriesIndex).NodeNo, _
                                                AdditionalFiles.DescriptionNodes, 0, -1, 0))
                                        End If
                                    Else
                                        Loc.Name = String.Concat(tarpPlots(PlotIndex).SeriesData(SeriesIndex).SourceSheetName, _
                                        ":", tarpPlots(PlotIndex).SeriesData(SeriesIndex).NodeNo)
                                    End If
                                Else
                                    Loc.Name = tarpPlots(PlotIndex).SeriesData(SeriesIndex).LabelText
                                End If

                                LastString = Format(Now(), "hh:mm:ss") & ": Defining Series " & CStr(SeriesIndex) & " X and Y Values"
                                LogStream.WriteLine(LastString)
                                If tarpPreference.DebugPlot Then MsgBox(LastString)
                                ' Range formulas alternate RowChar with a row number and ColChar
                                ' with a column number. For example, take LeftColumnCount 3,
                                ' LeftHeaderCount 1, LastCycleStartFiltered 10,
                                ' LastCycleEndFiltered 50 and NodeXLIndex 4. Transposed data reads
                                ' X from rows 15–55 of column 2 and Y from the same rows of column
                                ' 7; otherwise rows and columns swap roles.
                                If tarpDataSets(ii).TransposeOutput Then
                                    Loc.XValues = "='" & tarpPlots(PlotIndex).SeriesData(SeriesIndex).SourceSheetName & "'!" & _
                                            RowChar & (tarpDataSets(ii).LastCycleStartFiltered + (LeftColumnCount + 2)) & ColChar & CStr(1 + LeftHeaderCount) & ":" & _
                                            RowChar & (tarpDataSets(ii).LastCycleEndFiltered + (LeftColumnCount + 2)) & ColChar & (CStr(1 + LeftHeaderCount))
                                    Loc.Values = "='" & tarpPlots(PlotIndex).SeriesData(SeriesIndex).SourceSheetName & "'!" & _
                                            RowChar & (tarpDataSets(ii).LastCycleStartFiltered + (LeftColumnCount + 2)) & ColChar & CStr(NodeXLIndex + 2 + LeftHeaderCount) & ":" & _
                                            RowChar & (tarpDataSets(ii).LastCycleEndFiltered + (LeftColumnCount + 2)) & ColChar & CStr(NodeXLIndex + 2 + LeftHeaderCount)
                                Else
                                    Loc.XValues = "='" & tarpPlots(PlotIndex).SeriesData(SeriesIndex).SourceSheetName & "'!" & _
                                            RowChar & (1 + LeftHeaderCount) & ColChar & (tarpDataSets(ii).LastCycleStartFiltered + (LeftColumnCount + 2)) & ":" & _
                                            RowChar & (1 + LeftHeaderCount) & ColChar & (tarpDataSets(ii).LastCycleEndFiltered + (LeftColumnCount + 2))
                                    Loc.Values = "='" & tarpPlots(PlotIndex).SeriesData(SeriesIndex).SourceSheetName & "'!" & _
                                            RowChar & (NodeXLIndex + 2 + LeftHeaderCount) & ColChar & (tarpDataSets(ii).LastCycleStartFiltered + (LeftColumnCount + 2)) & ":" & _
                                            RowChar & (NodeXLIndex + 2 + LeftHeaderCount) & ColChar & (tarpDataSets(ii).LastCycleEndFiltered + (LeftColumnCount + 2))
                                End If
                                LastString = Format(Now(), "hh:mm:ss") & ": Series " & CStr(SeriesIndex) & " X and Y Values defined"
                                LogStream.WriteLine(LastString)
                                If tarpPreference.DebugPlot Then MsgBox(LastString)

                                LastString = Format(Now(), "hh:mm:ss") & ": Defining Series " & CStr(SeriesIndex) & " line properties"
                                LogStream.WriteLine(LastString)
                                If tarpPreference.DebugPlot Then MsgBox(LastString)

                                ' With ExcelVer 12, a density line type is rewritten to Solid on
                                ' the plot data itself. The density rows of the shared xlLineTypes
                                ' table get new style codes, and the series border is given color
                                ' 255. These changes persist for later series and plots.
                                If ExcelVer = 12 Then
                                    If tarpPlots(PlotIndex).SeriesData(SeriesIndex).Linetype.ToLower Like "*density" Then
                                        tarpPlots(PlotIndex).SeriesData(SeriesIndex).Linetype = "Solid"
                                        For LineTypeIndex = 0 To xlLineTypes.GetUpperBound(0)
                                            If xlLineTypes(LineTypeIndex, 0) = "High Density" Then
                                                xlLineTypes(LineTypeIndex, 1) = "-4126"
                                            Else
                                                If xlLineTypes(LineTypeIndex, 0) = "Med Density" Then
                                                    xlLineTypes(LineTypeIndex, 1) = "-4125"
                                                Else
                                                    If xlLineTypes(LineTypeIndex, 0) = "Low Density" Then
                                                        xlLineTypes(LineTypeIndex, 1) = "-4124"
                                                    End If
                                                End If
                                            End If
                                        Next
                                        Loc.border.color = 255
                                    End If
                                End If
                                With tarpPlots(PlotIndex).SeriesData(SeriesIndex)
                                    ' BinarySearch returns -1 for names missing from a lookup
                                    ' table, and such attributes stay at Excel's defaults. Column
                                    ' 1 of each table holds the Excel code as text, converted with
                                    ' CInt.
                                    XLIndex = BinarySearch(.Linetype, xlLineTypes, 0, 0)
                                    If XLIndex <> -1 Then
                                        Loc.Border.LineStyle = CInt(xlLineTypes(XLIndex, 1))
                                    End If
                                    XLIndex = BinarySearch(.Color, xlColors, 0, 0)
                                    If XLIndex <> -1 Then
                                        Loc.Border.ColorIndex = CInt(xlColors(XLIndex, 1))
                                    End If
                                    XLIndex = BinarySearch(.Weight, xlWeights, 0, 0)
                                    If XLIndex <> -1 Then
                                        Loc.Border.Weight = CInt(xlWeights(XLIndex, 1))
                                    End If

                                    ' A frequency of 1 marks every point through series-level
                                    ' properties. Other frequencies are handled point by point in
                                    ' the later pass.
                                    If .MarkerFrequency = 1 Then

                                        LastString = Format(Now(), "hh:mm:ss") & ": Defining Series " & CStr(SeriesIndex) & " marker properties (1)"
                                        LogStream.WriteLine(LastString)
                                        If tarpPreference.DebugPlot Then MsgBox(LastString)

                                        ' Marker colors, size and shadow are applied only when the
                                        ' marker type itself is found in xlSymbols.
                                        XLIndex = BinarySearch(.MarkerType, xlSymbols, 0, 0)
                                        If XLIndex <> -1 Then
                                            Loc.MarkerStyle = CInt(xlSymbols(XLIndex, 1))
                                            XLIndex = BinarySearch(.MarkerForeColor, xlColors, 0, 0)
                                            If XLIndex <> -1 Then
                                                Loc.MarkerForegroundColorIndex = CInt(xlColors(XLIndex, 1))
                                            End If
                                            XLIndex = BinarySearch(.MarkerBackColor, xlColors, 0, 0)
                                            If XLIndex <> -1 Then
                                                Loc.MarkerBackgroundColorIndex = CInt(xlColors(XLIndex, 1))
                                            End If
                                            Loc.MarkerSize = .MarkerSize
                                            Loc.Shadow = .MarkerShadow

                                            XLIndex = BinarySearch(.MarkerType, xlSymbols, 0, 0)
                                            Loc.MarkerStyle = CInt(xlSymbols(XLIndex, 1))
                                        End If
                                    End If
                                    ' Setting FoundDataSet stops both the node scan and the
                                    ' data-set scan once a series has been added.
                                    FoundDataSet = True
                                    Loc = Nothing
                                End With
                            End If

                            If FoundDataSet Then
                                Exit For
                            End If
                        Next
                        If FoundDataSet Then
                            Exit For
                        End If
                        ' A value of the bound plus one means the node loop finished without a
                        ' match in a data set whose sheet did exist.
                        If NodeXLIndex = tarpDataSets(ii).OutputNodeList.GetUpperBound(0) + _
                            tarpDataSets(ii).LocalGroupList.GetUpperBound(0) + _
                            tarpDataSets(ii).LocalParameterList.GetUpperBound(0) + 3 Then
                            MsgBox("DataSet was found, but specified node (" & _
                            tarpPlots(PlotIndex).SeriesData(SeriesIndex).NodeNo & _
                            ") was not found in DataSet (" & _
                            tarpDataSets(ii).SheetName & _
                            ")")
                        End If
                        ' Only the first data set with a matching sheet name is searched.
                        Exit For
                    End If
                Next
                ' ii equals Count only when the loop ran through without finding the sheet.
                If ii = tarpDataSets.Count Then
                    MsgBox("DataSet was not found")
                End If
            Next

            ' The later pass restarts SeriesCount and repeats the matching rules used above, so
            ' each match counts up to the chart series added for it. Changing the rules in one
            ' pass but not the other would format the wrong series.
            SeriesCount = 0

            For SeriesIndex = 1 To UBound(tarpPlots(PlotIndex).SeriesData) 'Change axes
                FoundDataSet = False
                For ii = 0 To tarpDataSets.Count - 1
                    If tarpDataSets(ii).SheetName = tarpPlots(PlotIndex).SeriesData(SeriesIndex).SourceSheetName Then

                        ' Search for the output node of interest (should eventually search through all outputs)
                        ' The same flat range as the first pass: outputs, groups, then parameters.
                        NodeXLIndex = UBound(tarpDataSets(ii).OutputNodeList) + UBound(tarpDataSets(ii).LocalGroupList) + UBound(tarpDataSets(ii).LocalParameterList) + 2

                        ' A For loop's upper limit is evaluated once at entry, so NodeXLIndex can
                        ' serve as both the precomputed bound and the counter.
                        For NodeXLIndex = 0 To NodeXLIndex
                            FoundSeries = False

                            If NodeXLIndex <= UBound(tarpDataSets(ii).OutputNodeList) Then
                                If tarpDataSets(ii).OutputNodeList(NodeXLIndex).ToUpper = tarpPlots(PlotIndex).SeriesData(SeriesIndex).NodeNo.ToUpper Then
                                    FoundSeries = True
                                End If
                                If tarpDataSets(ii).OutputNodeList(NodeXLIndex).ToUpper = "-" & tarpPlots(PlotIndex).SeriesData(SeriesIndex).NodeNo.ToUpper Then
                                    FoundSeries = True
                                End If
                            Else
                                If NodeXLIndex <= UBound(tarpDataSets(ii).OutputNodeList) + UBound(tarpDataSets(ii).LocalGroupList) + 1 Then
                                    If Trim(tarpDataSets(ii).LocalGroupList(NodeXLIndex - _
                                    UBound(tarpDataSets(ii).OutputNodeList) - 1)).ToUpper = _
                                    tarpPlots(PlotIndex).SeriesData(SeriesIndex).NodeNo.ToUpper Then
                                        For GroupIndex = 0 To tarpGroups.Count - 1
                                            If tarpDataSets(ii).LocalGroupList(NodeXLIndex - _
                                            UBound(tarpDataSets(ii).OutputNodeList) - 1).ToUpper = String.Concat(Space((tarpGroups(GroupIndex).GroupLevel - 1) * 2), _
                                            tarpGroups(GroupIndex).GroupName.ToUpper) Then
                                                FoundSeries = True
                                                Exit For
                                            End If
                                        Next
                                    End If
                                Else
                                    For ParamIndex = 0 To tarpParameters.Count - 1
                                        ' This is the same parameter offset as in the earlier
                                        ' pass, written as two separate minus-one steps.
                                        If Not IsNothing(tarpDataSets(ii).LocalParameterList(NodeXLIndex - _
                                        UBound(tarpDataSets(ii).OutputNodeList) - 1 - _
                                        UBound(tarpDataSets(ii).LocalGroupList) - 1)) AndAlso _
                                        tarpDataSets(ii).LocalParameterList(NodeXLIndex - _
                                        UBound(tarpDataSets(ii).OutputNodeList) - 1 - _
                                        UBound(tarpDataSets(ii).LocalGroupList) - 1).ToUpper = _
                                        tarpPlots(PlotIndex).SeriesData(SeriesIndex).NodeNo.ToUpper Then
                                            FoundSeries = True
                                            Exit For
                                        End If
                                    Next
                                End If
                            End If

                            If FoundSeries Then
                                SeriesCount = SeriesCount + 1

                                LastString = Format(Now(), "hh:mm:ss") & _
                                        ": Defining Series " & _
                                        CStr(SeriesIndex) & _
                                        " axis (Pri/Sec)"
                                LogStream.WriteLine(LastString)
                                If tarpPreference.DebugPlot Then MsgBox(LastString)

                                If Not tarpPlots(PlotIndex).SeriesData(SeriesIndex).PrimaryAxis Then
                                    ' AxisGroup 2 moves the series to the secondary value axis.
                                    ' This is done only after every series exists.
                                    MyChart.SeriesCollection(SeriesCount).AxisGroup = 2
                                End If
                                If tarpPlots(PlotIndex).SeriesData(SeriesIndex).MarkerFrequency <> 1 Then
                                    LastString = Format(Now(), "hh:mm:ss") & _
                                    ": Defining Series " & _
                                    CStr(SeriesIndex) & _
                                    " marker properties (non 1)"
                                    LogStream.WriteLine(LastString)
                                    If tarpPreference.DebugPlot Then MsgBox(LastString)

                                    ' Nothing is marked when the marker type is not found in
                                    ' xlSymbols.
                                    XLIndex = BinarySearch(tarpPlots(PlotIndex).SeriesData(SeriesIndex).MarkerType, xlSymbols, 0, 0)
                                    If XLIndex <> -1 Then
                                        ' The legend key is styled directly because the series
                                        ' keeps the marker-less line style and only selected
                                        ' points receive markers.
                                        Dim LegendEntry As Object = MyChart.Legend.LegendEntries(SeriesCount).LegendKey
                                        XLIndex = BinarySearch(tarpPlots(PlotIndex).SeriesData(SeriesIndex).MarkerType, xlSymbols, 0, 0)
                                        LegendEntry.MarkerStyle = CInt(xlSymbols(XLIndex, 1))
                                        XLIndex = BinarySearch(tarpPlots(PlotIndex).SeriesData(SeriesIndex).MarkerForeColor, xlColors, 0, 0)
                                        If XLIndex <> -1 Then
                                            LegendEntry.MarkerForegroundColorIndex = CInt(xlColors(XLIndex, 1))
                                        End If
                                        XLIndex = BinarySearch(tarpPlots(PlotIndex).SeriesData(SeriesIndex).MarkerBackColor, xlColors, 0, 0)
                                        If XLIndex <> -1 Then
                                            LegendEntry.MarkerBackgroundColorIndex = CInt(xlColors(XLIndex, 1))
                                        End If
                                        LegendEntry.MarkerSize = tarpPlots(PlotIndex).SeriesData(SeriesIndex).MarkerSize
                                        LegendEntry.Shadow = tarpPlots(PlotIndex).SeriesData(SeriesIndex).MarkerShadow
                                        LegendEntry = Nothing

                                        For PtIndex = 1 To MyChart.SeriesCollection(SeriesCount).Points.Count
                                            ' Markers go on points 1, 1+f, 1+2f and so on; with
                                            ' MarkerFrequency 5 that is points 1, 6 and 11. Every
                                            ' other point gets MarkerStyle 0.
                                            If (PtIndex - 1) Mod tarpPlots(PlotIndex).SeriesData(SeriesIndex).MarkerFrequency = 0 Then
                                                With MyChart.SeriesCollection(SeriesCount).Points(PtIndex)
                                                    XLIndex = BinarySearch(tarpPlots(PlotIndex).SeriesData(SeriesIndex).MarkerType, xlSymbols, 0, 0)
                                                    .MarkerStyle = CInt(xlSymbols(XLIndex, 1))
                                                    XLIndex = BinarySearch(tarpPlots(PlotIndex).SeriesData(SeriesIndex).MarkerForeColor, xlColors, 0, 0)
                                                    If XLIndex <> -1 Then
                                                        .MarkerForegroundColorIndex = CInt(xlColors(XLIndex, 1))
                                                    End If
                                                    XLIndex = BinarySearch(tarpPlots(PlotIndex).SeriesData(SeriesIndex).MarkerBackColor, xlColors, 0, 0)
                                                    If XLIndex <> -1 Then
                                                        .MarkerBackgroundColorIndex = CInt(xlColors(XLIndex, 1))
                                                    End If
                                                    .MarkerSize = tarpPlots(PlotIndex).SeriesData(SeriesIndex).MarkerSize
                                                    .Shadow = tarpPlots(PlotIndex).SeriesData(SeriesIndex).MarkerShadow
                                                End With
                                            Else
                                                With MyChart.SeriesCollection(SeriesCount).Points(PtIndex)
                                                    .MarkerStyle = 0
                                                End With
                                            End If
                                        Next
                                    End If
                                End If
                            End If
                        Next
                    End If
                Next
            Next

            Dim tmpChartElement As Office.MsoChartElementType
            tmpChartElement = Office.MsoChartElementType.msoElementChartTitleCenteredOverlay

            LastString = Format(Now(), "hh:mm:ss") & ": Adding Plot Title"
            LogStream.WriteLine(LastString)
            If tarpPreference.DebugPlot Then MsgBox(LastString)

            ' A blank or whitespace-only title turns the chart title off, and the legend's top
            ' offset later depends on the same test.
            If Trim(tarpPlots(PlotIndex).Title) <> "" Then
                ' The chart is activated first because Select acts on the active sheet.
                MyChart.Activate()
                MyChart.HasTitle = True
                MyChart.ChartTitle.Select()
                MyChart.ChartTitle().Text = tarpPlots(PlotIndex).Title
                MyChart.ChartTitle.Top = 1
            Else
                MyChart.HasTitle = False
            End If

            LastString = Format(Now(), "hh:mm:ss") & ": Adding X Axis Properties"
            LogStream.WriteLine(LastString)
            If tarpPreference.DebugPlot Then MsgBox(LastString)

            With MyChart.Axes(Excel.XlAxisType.xlCategory, Excel.XlAxisGroup.xlPrimary)

                .HasTitle = True
                .AxisTitle.Characters.text = XTitle

                ' The values -100000 and 100000 mark a limit as unset, so the computed XMin or
                ' XMax is used; any other value is taken as given. Autoscaling stays off either
                ' way.
                If tarpPlots(PlotIndex).XAxis.Minimum = -100000 Then
                    .MinimumScaleIsAuto = False
                    .MinimumScale = XMin
                Else
                    .MinimumScaleIsAuto = False
                    .MinimumScale = tarpPlots(PlotIndex).XAxis.Minimum
                End If

                If tarpPlots(PlotIndex).XAxis.Maximum = 100000 Then
                    .MaximumScaleIsAuto = False
                    .MaximumScale = XMax
                Else
                    .MaximumScaleIsAuto = False
                    .MaximumScale = tarpPlots(PlotIndex).XAxis.Maximum
                End If

                .HasMajorGridlines = True
                .MajorUnitIsAuto = False
                .MajorUnit = XMajor
                ' Equal major and minor units mean no minor gridlines, and the minor unit then
                ' returns to automatic.
                If XMajor <> XMinor Then
                    .HasMinorGridlines = True
                    .MinorUnitIsAuto = False
                    .MinorUnit = XMinor
                Else
                    .HasMinorGridlines = False
                    .MinorUnitIsAuto = True
                End If

                ' Tick labels sit at the low end of the axis rather than where the other axis
                ' crosses.
                .MajorTickMark = Excel.Constants.xlMinusValues
                .MinorTickMark = Excel.Constants.xlNone
                .TickLabelPosition = Excel.Constants.xlLow
            End With

            LastString = Format(Now(), "hh:mm:ss") & ": Adding Y Axis Properties"
            LogStream.WriteLine(LastString)
            If tarpPreference.DebugPlot Then MsgBox(LastString)

            With MyChart.Axes(Excel.XlAxisType.xlValue, Excel.XlAxisGroup.xlPrimary)

                .HasTitle = True
                .AxisTitle.Characters.text = PrimaryYTitle

                ' Same sentinel handling as on the X axis, using the rounded PrimYMin and
                ' PrimYMax.
                If tarpPlots(PlotIndex).YAxisPrimary.Minimum = -100000 Then
                    .MinimumScaleIsAuto = False
                    .MinimumScale = PrimYMin
                Else
                    .MinimumScaleIsAuto = False
                    .MinimumScale = tarpPlots(PlotIndex).YAxisPrimary.Minimum
                End If

                If tarpPlots(PlotIndex).YAxisPrimary.Maximum = 100000 Then
                    .MaximumScaleIsAuto = False
                    .MaximumScale = PrimYMax
                Else
                    .MaximumScaleIsAuto = False
                    .MaximumScale = tarpPlots(PlotIndex).YAxisPrimary.Maximum
                End If

                ' Primary Y units come straight from the plot settings; the rounding above adjusts
                ' only the limits.
                .HasMajorGridlines = True
                .MajorUnitIsAuto = False
                .MajorUnit = tarpPlots(PlotIndex).YAxisPrimary.MajorDivision
                If tarpPlots(PlotIndex).YAxisPrimary.MajorDivision <> tarpPlots(PlotIndex).YAxisPrimary.MinorDivision Then
                    .HasMinorGridlines = True
                    .MinorUnitIsAuto = False
                    .MinorUnit = tarpPlots(PlotIndex).YAxisPrimary.MinorDivision
                Else
                    .HasMinorGridlines = False
                    .MinorUnitIsAuto = True
                End If

                .MajorTickMark = Excel.Constants.xlMinusValues
                .MinorTickMark = Excel.Constants.xlNone
                .TickLabelPosition = Excel.Constants.xlLow
            End With

            LastString = Format(Now(), "hh:mm:ss") & ": Adding Secondary Y Axis Properties"
            LogStream.WriteLine(LastString)
            If tarpPreference.DebugPlot Then MsgBox(LastString)

            ' The secondary axis is formatted only when SecondaryPlot was set. No limits are
            ' computed for it, so its sentinel values fall back to Excel autoscaling.
            If SecondaryPlot Then
                With MyChart.Axes(Excel.XlAxisType.xlValue, Excel.XlAxisGroup.xlSecondary)

                    .HasTitle = True
                    .AxisTitle.Characters.text = SecondaryYTitle

                    If tarpPlots(PlotIndex).YAxisSecondary.Minimum = -100000 Then
                        .MinimumScaleIsAuto = True
                    Else
                        .MinimumScaleIsAuto = False
                        .MinimumScale = tarpPlots(PlotIndex).YAxisSecondary.Minimum
                    End If

                    If tarpPlots(PlotIndex).YAxisSecondary.Maximum = 100000 Then
                        .MaximumScaleIsAuto = True
                    Else
                        .MaximumScaleIsAuto = False
                        .MaximumScale = tarpPlots(PlotIndex).YAxisSecondary.Maximum
                    End If

                    ' Unlike the primary axes, no gridlines are switched on here.
                    .MajorUnitIsAuto = False
                    .MajorUnit = tarpPlots(PlotIndex).YAxisSecondary.MajorDivision
                    If tarpPlots(PlotIndex).YAxisSecondary.MajorDivision <> tarpPlots(PlotIndex).YAxisSecondary.MinorDivision Then
                        .MinorUnitIsAuto = False
                        .MinorUnit = tarpPlots(PlotIndex).YAxisSecondary.MinorDivision
                    Else
                        .MinorUnitIsAuto = True
                    End If

                    .MajorTickMark = Excel.Constants.xlMinusValues
                    .MinorTickMark = Excel.Constants.xlNone
                    .TickLabelPosition = Excel.Constants.xlCross
                End With
            End If

            LastString = Format(Now(), "hh:mm:ss") & ": Formatting Legend"
            LogStream.WriteLine(LastString)
            If tarpPreference.DebugPlot Then MsgBox(LastString)

            ' Loc counts legend entries on the first row. Entries are laid out row by row, so the
            ' first later entry whose Left equals entry 1's Left starts the second row.
            Loc = 1
            With MyChart
                .HasLegend = True
                With .Legend
                    ' The legend is placed at the top with a fixed left offset and width, which
                    ' determines how many entries fit per row.
                    .Position = Excel.XlLegendPosition.xlLegendPositionTop
                    .Font.Size = 9
                    .Left = 30
                    .Width = 631
                    For ii = 2 To .LegendEntries().Count
                        If .LegendEntries(ii).Left = .LegendEntries(1).Left Then
                            Exit For
                        Else
                            Loc += 1
                        End If
                    Next
                    ' Legend height is 14 points per row, with rows equal to the ceiling of
                    ' requested series divided by entries per row. For example, 7 series at 3 per
                    ' row give Fix(7/3) = 2 plus 1 for the remainder, so 3 rows and 42 points. The
                    ' count comes from SeriesData, not from the series actually added.
                    .Height = 14 * (Fix((UBound(tarpPlots(PlotIndex).SeriesData)) / Loc) + IIf(UBound(tarpPlots(PlotIndex).SeriesData) Mod Loc = 0, 0, 1))
                    ' The legend starts 21 points down when a title is shown and 1 point down
                    ' otherwise.
                    .Top = IIf(Trim(tarpPlots(PlotIndex).Title) <> "", 21, 1)
                End With
            End With

            LastString = Format(Now(), "hh:mm:ss") & ": Formatting PlotArea"
            LogStream.WriteLine(LastString)
            If tarpPreference.DebugPlot Then MsgBox(LastString)

            With MyChart.PlotArea
                .Border.Weight = Excel.XlBorderWeight.xlThin
                .Border.LineStyle = Excel.Constants.xlAutomatic
                .Interior.ColorIndex = Excel.Constants.xlAutomatic
                ' The plot area starts just below the legend and fills down to 442 points. It is
                ' narrower (633 against 656) when a secondary axis is drawn.
                .Top = CInt(MyChart.Legend.Top + MyChart.Legend.Height)
                .Height = 442 - .Top
                .Width = IIf(SecondaryPlot, 633, 656)
            End With

            LastString = Format(Now(), "hh:mm:ss") & ": Plot " & tarpPlots(PlotIndex).SheetName & " Created"
            LogStream.WriteLine(LastString)
            If tarpPreference.DebugPlot Then MsgBox(LastString)
        Next

        ' Progress is hidden here on normal completion or cancellation; the handler hides it after
        ' an error.
        If FormOutput Then
            Progress.Visible = False
        End If

        LastString = Format(Now(), "hh:mm:ss") & ": All Plots Created"
        LogStream.WriteLine(LastString)
        If tarpPreference.DebugPlot Then MsgBox(LastString)
        Exit Sub
' The handler shows and logs the last checkpoint, the current plot and the error, then sets
' ErrorEncountered so callers can tell the run failed. It does not rethrow.
MyErrorHandler:
        MsgBox("Error in tarpSession.CreateXLPlots" & vbCrLf & _
        "Last known checkpoint was " & LastString & vbCrLf & _
        " on plot " & tarpPlots(PlotIndex).SheetName & vbCrLf & _
        Err.Description & vbCrLf & _
        "at line number " & Err.Erl)
        LogStream.WriteLine("Error in tarpSession.CreateXLPlots" & vbCrLf & _
        "Last known checkpoint was " & LastString & vbCrLf & _
       " on plot " & tarpPlots(PlotIndex).SheetName & vbCrLf & _
        Err.Description & vbCrLf & _
            "at line number " & Err.Erl)
        If FormOutput Then
            Progress.Visible = False
        End If
        ErrorEncountered = True
    End Sub

End Class
