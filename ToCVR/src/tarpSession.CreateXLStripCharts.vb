' Builds one Excel worksheet for each entry of tarpStripCharts and stacks that entry's NoCharts XY
' scatter charts down it. Each chart plots the last-cycle rows or columns of data sheets already
' in XLBook, referenced through range formulas. For every chart, the code first scans all the
' strip chart's series to get the time span and the value range of each chart location, and rounds
' them into axis limits. It then adds the series whose ChartLocation matches the chart, styles
' lines and markers from the lookup tables, formats axes, legend and plot area, and finally moves
' the chart onto the worksheet and sizes it. ErrMsg is rewritten before each step so the error
' handler can report the last checkpoint reached; the handler sets ErrorEncountered instead of
' raising. When FormOutput is set, Status and Progress show progress per strip chart and IsRunning
' is polled so the user can cancel.
Imports Microsoft.Office.Interop
Partial Public Class tarpSession
    Inherits System.Windows.Forms.Control

    ''' <summary>
    ''' XLBook must already hold the sheets named by each series' SourceSheetName, because every
    ''' series formula refers to them by name. ColumnNumberHeadersIncluded shifts the node dimension
    ''' of each range by one. LeftColumnCount plus a fixed 2 is added to the filtered cycle start
    ''' and end to reach the data. When FormOutput is True, Status and Progress are used without a
    ''' Nothing check, so both must be supplied.
    ''' </summary>
    Public Sub CreateXLStripCharts(ByRef XLBook As Excel.Workbook, Optional ByVal ColumnNumberHeadersIncluded As Boolean = False, Optional ByVal FormOutput As Boolean = False, Optional ByVal Status As System.Windows.Forms.StatusBar = Nothing, Optional ByVal Progress As System.Windows.Forms.ProgressBar = Nothing, Optional ByVal LeftColumnCount As Integer = 3)
        'Adds an excel chartsheet containing StripCharts to the Excel Workbook passed as XLBook
        'This is the second prototype for this code, and is expected to be memory and disk intensive
        '   but fast. Other prototypes should emphasize low memory requirements, but slowness may be
        '   acceptible, however at the time of coding the option of large memory requirements being
        '   acceptible has not been ruled out.

        Dim i, j, k, l, m, n, idx, lt, seriesIndex, lastCycleStart, lastCycleEnd, SourceNodeIndex As Integer
        Dim s As Integer
        Dim ser As Object
        Dim Sht As Excel.Worksheet, Cht As Excel.Chart
        Dim plotWidth, plotHeight As Single
        Dim dataSet As tarpDataSetCollection.tarpDataSet
        Dim dateStampNeeded, serCreated As Boolean
        Dim StripChartTop, StripChartWidth As Single
        ' Indexed directly by a series' ChartLocation, so that value must lie in 0..6; only slots
        ' 1 to 6 are seeded and rounded, and slot i sets the y axis of chart i.
        Dim minValues(), maxValues() As Single
        Dim lastPeriod, firstPeriod, cyclePeriod As Single
        Dim ColOffset As Byte
        ' Major and Minor start as the strip chart's x-axis divisions and may be replaced while
        ' the time limits are rounded; they become the x-axis major and minor units.
        Dim Major, Minor As Single
        Dim xAxisTitle, yAxisTitle, tmpstring As String
        Dim ErrMsg As String
        ' Holds a legend key while sparse markers are set, not an axis.
        Dim xaxis As Object
        Dim bln As Boolean

        ' Any runtime error jumps to Err_Handler at the end. The two spots that switch to Resume
        ' Next restore this handler straight afterwards, so later failures are still reported with
        ' the current checkpoint.
        On Error GoTo Err_Handler

        ErrMsg = Format(Now, "hh:mm:ss") & ": Creating StripCharts"
        ' Most log writes, including those in the error handler, assume LogStream is open; only
        ' the cancel message checks it for Nothing.
        LogStream.WriteLine(ErrMsg)
        If tarpPreference.DebugPlot Then MsgBox(ErrMsg)

        ' ColOffset is added to the node-side index of every series range, so a leading header row
        ' or column of numbers is skipped.
        If ColumnNumberHeadersIncluded Then
            ColOffset = 1
        Else
            ColOffset = 0
        End If

        If FormOutput Then
            Progress.Visible = True
        End If

        ' k is also read by Err_Handler to name the strip chart that failed, so it must stay the
        ' current index when an error occurs.
        For k = 0 To tarpStripCharts.Count - 1
            If FormOutput Then
                Status.Panels(0).Text = "Creating StripChart (" & tarpStripCharts(k).SheetName & ")"
                ' Reports the midpoint of strip chart k, not its end. With 4 strip charts, k=0
                ' gives 12.5, which CType rounds to even as 12, and k=1 gives 37.5, which rounds
                ' to 38.
                Progress.Value = CType(((k + 0.5) / (tarpStripCharts.Count)) * 100, Integer)
                Status.Panels(2).Text = Progress.Value.ToString & "%"
                ' DoEvents lets the form handle pending input, so a cancel that clears IsRunning
                ' is seen on the next check. Exiting here skips the remaining strip charts but
                ' still runs the normal ending, which hides the progress bar and logs completion.
                Application.DoEvents()
                If Not IsRunning Then
                    If Not IsNothing(LogStream) Then
                        LogStream.WriteLine("User Cancelled operation")
                    End If
                    Exit For
                End If
            End If

            'Creating the output chartsheet block here
            plotHeight = 791.4
            ' The 750 replaces the value just assigned and is the total height shared by all
            ' charts on the sheet; each chart later gets plotHeight / NoCharts.
            plotHeight = 750                  '25 rows at 30 (non variable)

            'The chartsheet graphic was drawn against 6.6 inches of client area
            'The worksheet was drawn against 791.4 (6.6*120) points of client area
            '   A point is 1/72 of an inch (120 points is 5/3 of an inch).
            'This appears to be the core issue of why the image is not being scaled as expected

            'Insert the Chart Title

            If tarpStripCharts(k).Title <> "" Then
                ' These 16 points are reserved for the title row written into cell A1 at the end,
                ' and the same 16 is added to each chart's Top when a title exists.
                plotHeight = plotHeight - 16   'Height of title cell including Margin
            End If
            ErrMsg = Format(Now, "hh:mm:ss") & ": Adding Sheet " & tarpStripCharts(k).SheetName
            LogStream.WriteLine(ErrMsg)
            ' Worksheets.Add inserts the sheet into XLBook; naming it SheetName fails, and goes to
            ' Err_Handler, if the workbook already has a sheet with that name.
            Sht = XLBook.Worksheets.Add

            Sht.Name = tarpStripCharts(k).SheetName
            Sht.Columns("A:A").columnwidth = 100.56
            ' Only the 95 width takes effect, since it overwrites the line before.
            Sht.Columns("A:A").columnwidth = 95       'Single column
            ' i is the chart's position from top to bottom. It selects which series go on this
            ' chart, which slot of minValues/maxValues sets the y axis, and which item of
            ' Sht.Shapes is sized after the chart is moved onto the sheet.
            For i = 1 To tarpStripCharts(k).NoCharts
                If tarpPreference.DebugPlot Then MsgBox(ErrMsg)
                ' The chart starts as its own chart sheet; it is filled and formatted there and
                ' only later moved onto Sht as an embedded object.
                Cht = XLBook.Charts.Add
                Cht.Location(Excel.XlChartLocation.xlLocationAsNewSheet)
                'Add Charts to StripChart
                ErrMsg = Format(Now, "hh:mm:ss") & ": Sheet " & tarpStripCharts(k).SheetName & " added"
                LogStream.WriteLine(ErrMsg)
                If tarpPreference.DebugPlot Then MsgBox(ErrMsg)

                ' ReDim clears both arrays each pass. Seeding max with -1e10 and min with +1e10
                ' lets the first real value of each slot replace the seed. firstPeriod and
                ' lastPeriod use the same scheme for the time span.
                ReDim maxValues(6), minValues(6)
                maxValues(1) = -10000000000.0
                minValues(1) = 10000000000.0
                maxValues(2) = -10000000000.0
                minValues(2) = 10000000000.0
                maxValues(3) = -10000000000.0
                minValues(3) = 10000000000.0
                maxValues(4) = -10000000000.0
                minValues(4) = 10000000000.0
                maxValues(5) = -10000000000.0
                minValues(5) = 10000000000.0
                maxValues(6) = -10000000000.0
                minValues(6) = 10000000000.0
                lastPeriod = -10000000000.0
                firstPeriod = 10000000000.0

                ' Index 0 of SeriesData is skipped, both here and when series are added. This scan
                ' covers every series of the strip chart, not only those on chart i, so every
                ' chart gets the same time limits. The per-slot ranges are rebuilt with the same
                ' result on each pass of i.
                For j = 1 To tarpStripCharts(k).SeriesData.GetUpperBound(0)
                    ' The data set is looked up by the series' source sheet name, and its last
                    ' cycle supplies both the time span and the min/max values.
                    dataSet = tarpDataSets.Item(tarpStripCharts(k).SeriesData(j).SourceSheetName)
                    ' Time steps at LastCycleStart and LastCycleEnd bound the plotted cycle. When
                    ' source and target time units differ, they are scaled by the factor held in
                    ' ConversionArray, so the span is in the units used by the x-axis title.
                    cyclePeriod = dataSet.TimeSteps(dataSet.LastCycleStart)
                    If dataSet.ConvertTimeFrom <> dataSet.ConvertTimeTo Then
                        cyclePeriod = cyclePeriod * dataSet.ConversionArray(0, dataSet.ConvertTimeFrom, dataSet.ConvertTimeTo, 0)
                    End If
                    If cyclePeriod < firstPeriod Then firstPeriod = cyclePeriod
                    cyclePeriod = dataSet.TimeSteps(dataSet.LastCycleEnd)
                    If dataSet.ConvertTimeFrom <> dataSet.ConvertTimeTo Then
                        cyclePeriod = cyclePeriod * dataSet.ConversionArray(0, dataSet.ConvertTimeFrom, dataSet.ConvertTimeTo, 0)
                    End If
                    If cyclePeriod > lastPeriod Then lastPeriod = cyclePeriod
                    ' GetNodeIndex gives -1 when NodeNo is not an output node. The name is then
                    ' tried as a local group (entries trimmed, compared case-insensitively) and,
                    ' failing that, as a local parameter (entries compared case-insensitively but
                    ' not trimmed). Nothing entries in either list are skipped.
                    SourceNodeIndex = dataSet.GetNodeIndex(tarpStripCharts(k).SeriesData(j).NodeNo)
                    If SourceNodeIndex <> -1 Then
                        If dataSet.MinOverLastCycle(SourceNodeIndex) < minValues(tarpStripCharts(k).SeriesData(j).ChartLocation) Then minValues(tarpStripCharts(k).SeriesData(j).ChartLocation) = dataSet.MinOverLastCycle(SourceNodeIndex)
                        If dataSet.MaxOverLastCycle(SourceNodeIndex) > maxValues(tarpStripCharts(k).SeriesData(j).ChartLocation) Then maxValues(tarpStripCharts(k).SeriesData(j).ChartLocation) = dataSet.MaxOverLastCycle(SourceNodeIndex)
                    Else
                        For m = 0 To dataSet.LocalGroupList.GetUpperBound(0)
                            If Not IsNothing(dataSet.LocalGroupList(m)) AndAlso dataSet.LocalGroupList(m).ToUpper.Trim = tarpStripCharts(k).SeriesData(j).NodeNo.ToUpper Then
                                If dataSet.LocalGroupMinOverLastCycle(m) < minValues(tarpStripCharts(k).SeriesData(j).ChartLocation) Then minValues(tarpStripCharts(k).SeriesData(j).ChartLocation) = dataSet.LocalGroupMinOverLastCycle(m)
                                If dataSet.LocalGroupMaxOverLastCycle(m) > maxValues(tarpStripCharts(k).SeriesData(j).ChartLocation) Then maxValues(tarpStripCharts(k).SeriesData(j).ChartLocation) = dataSet.LocalGroupMaxOverLastCycle(m)
                                Exit For
                            End If
                        Next
                        ' After a For loop runs to completion, m is one past the upper bound, so
                        ' this equality holds only when no group matched and Exit For was not
                        ' taken.
                        If m = dataSet.LocalGroupList.GetUpperBound(0) + 1 Then
                            For m = 0 To dataSet.LocalParameterList.GetUpperBound(0)
                                If Not IsNothing(dataSet.LocalParameterList(m)) AndAlso dataSet.LocalParameterList(m).ToUpper = tarpStripCharts(k).SeriesData(j).NodeNo.ToUpper Then
                                    If dataSet.LocalParamMinOverLastCycle(m) < minValues(tarpStripCharts(k).SeriesData(j).ChartLocation) Then minValues(tarpStripCharts(k).SeriesData(j).ChartLocation) = dataSet.LocalParamMinOverLastCycle(m)
                                    If dataSet.LocalParamMaxOverLastCycle(m) > maxValues(tarpStripCharts(k).SeriesData(j).ChartLocation) Then maxValues(tarpStripCharts(k).SeriesData(j).ChartLocation) = dataSet.LocalParamMaxOverLastCycle(m)
                                    Exit For
                                End If
                            Next
                        End If
                    End If
                    dataSet = Nothing
                Next
                Major = tarpStripCharts(k).XAxis.MajorDivision
                Minor = tarpStripCharts(k).XAxis.MinorDivision
                ' Wide spans are snapped to 1000 (or to Major when Major exceeds 1000), and Major
                ' is raised to at least 500. Example: span 0 to 8760 with Major 24 gives
                ' firstPeriod 0, lastPeriod (8+1)*1000 = 9000 and Major 500. Minor becomes 100
                ' only when Minor*50 exceeds the new Major, so a Minor of 6 is kept.
                If lastPeriod - firstPeriod > 5000 Then
                    If Major > 1000 Then
                        lastPeriod = (Int(lastPeriod / Major) + 1) * Major
                        firstPeriod = Int(firstPeriod / Major) * Major
                    Else
                        lastPeriod = (Int(lastPeriod / 1000.0) + 1) * 1000
                        firstPeriod = Int(firstPeriod / 1000.0) * 1000
                    End If
                    If Major < 500 Then
                        Major = 500
                        If Minor * 50 > Major Then Minor = 100
                    End If
                ElseIf lastPeriod - firstPeriod < 1 Then
                    ' Spans under 1 are snapped to 0.1 unless Major is already finer. Example: 0
                    ' to 0.45 with Major 24 gives lastPeriod (4+1)*0.1 = 0.5 and firstPeriod 0;
                    ' Major then drops to 0.1, and Minor drops to 0.02 unless it is 0.01 or less.
                    If Major < 0.1 Then
                        lastPeriod = (Int(lastPeriod / Major) + 1) * Major
                        firstPeriod = Int(firstPeriod / Major) * Major
                    Else
                        lastPeriod = (Int(lastPeriod / 0.1) + 1) * 0.1
                        firstPeriod = Int(firstPeriod / 0.1) * 0.1
                    End If
                    If Major > 1 Then
                        Major = 0.1
                        If Minor * 10 > Major Then Minor = 0.02
                    End If
                Else
                    ' When the span is shorter than Major, a finer Major/Minor pair is picked by
                    ' size. Example: 0 to 24 with Major 100 gives Major 1 and Minor 0.2, then
                    ' limits 0 and 25. A span of exactly 1 matches none of the cases and keeps its
                    ' Major.
                    If lastPeriod - firstPeriod < Major Then
                        If lastPeriod - firstPeriod > 1000.0 Then
                            Major = 100
                            Minor = 20
                        ElseIf lastPeriod - firstPeriod > 100.0 Then
                            Major = 10
                            Minor = 2
                        ElseIf lastPeriod - firstPeriod > 10.0 Then
                            Major = 1
                            Minor = 0.2
                        ElseIf lastPeriod - firstPeriod > 1.0 Then
                            Major = 0.1
                            Minor = 0.02
                        End If
                    End If
                    ' The upper limit always moves one whole Major past the floor, even when it is
                    ' already a multiple. For example, 0 to 24 with Major 6 gives limits 0 and 30.
                    lastPeriod = (Int(lastPeriod / Major) + 1) * Major
                    firstPeriod = Int(firstPeriod / Major) * Major
                End If
                ' The y limits are snapped to steps of 10, 1 or 5 depending on whether the span is
                ' above 100, below 10 or between. The maximum always rises one step past its
                ' floor, and a minimum that is already on a step drops one step. Example: 20.3 to
                ' 87.6 uses step 5 and gives 20 to 90, while a minimum of exactly 20 would give
                ' 15.
                For j = 1 To 6
                    If maxValues(j) - minValues(j) > 100.0 Then
                        maxValues(j) = (Int(maxValues(j) / 10.0) + 1) * 10
                        If minValues(j) = Int(minValues(j) / 10.0) * 10 Then
                            minValues(j) = (Int(minValues(j) / 10.0) - 1) * 10
                        Else
                            minValues(j) = Int(minValues(j) / 10.0) * 10
                        End If
                    ElseIf maxValues(j) - minValues(j) < 10.0 Then
                        maxValues(j) = (Int(maxValues(j) / 1.0) + 1) * 1
                        If minValues(j) = Int(minValues(j) / 1.0) * 1 Then
                            minValues(j) = (Int(minValues(j) / 1.0) - 1) * 1
                        Else
                            minValues(j) = Int(minValues(j) / 1.0) * 1
                        End If
                    Else
                        maxValues(j) = (Int(maxValues(j) / 5.0) + 1) * 5
                        If minValues(j) = Int(minValues(j) / 5.0) * 5 Then
                            minValues(j) = (Int(minValues(j) / 5.0) - 1) * 5
                        Else
                            minValues(j) = Int(minValues(j) / 5.0) * 5
                        End If
                    End If
                Next


                'Insert the data values
                n = 0
                ' n counts the series added to this chart so far. It is both the index of the
                ' newest series in SeriesCollection and the legend entry used for sparse markers.
                For seriesIndex = 1 To tarpStripCharts(k).SeriesData.GetUpperBound(0)
                    If tarpStripCharts(k).SeriesData(seriesIndex).ChartLocation = i Then
                        With Cht
                            .ChartType = Excel.XlChartType.xlXYScatterLinesNoMarkers
                            ErrMsg = Format(Now, "hh:mm:ss") & ": Deleting Existing Series"
                            LogStream.WriteLine(ErrMsg)
                            If tarpPreference.DebugPlot Then MsgBox(ErrMsg)
                            ' The existing series are cleared only before the first series is
                            ' added. Removing item 1 repeatedly, once per original count, empties
                            ' the collection, so later series land at index n.
                            If n = 0 Then
                                For j = 1 To .SeriesCollection.count
                                    .SeriesCollection(1).Delete
                                Next
                            End If
                            ' j is reused by the legend loop further down, so it is reset from
                            ' seriesIndex on every series instead of being kept across iterations.
                            j = seriesIndex

                            bln = False

                            ErrMsg = Format(Now, "hh:mm:ss") & ": Searching for specified DataSet for series " & j & " (" & tarpStripCharts(k).SeriesData(j).SourceSheetName & ")"
                            LogStream.WriteLine(ErrMsg)
                            If tarpPreference.DebugPlot Then MsgBox(ErrMsg)

                            ' Data sets are matched by exact, case-sensitive sheet name. The first
                            ' match is the only one searched, because of the Exit For after the
                            ' node search.
                            For l = 0 To tarpDataSets.Count - 1
                                If tarpDataSets(l).SheetName = tarpStripCharts(k).SeriesData(j).SourceSheetName Then
                                    ' the sheet has the data
                                    For m = 0 To tarpDataSets(l).OutputNodeList.GetUpperBound(0) + tarpDataSets(l).LocalGroupList.GetUpperBound(0) + tarpDataSets(l).LocalParameterList.GetUpperBound(0) + 2
                                        serCreated = False

                                        ErrMsg = Format(Now, "hh:mm:ss") & ": Searching for specified Node series " & j & " (" & tarpStripCharts(k).SeriesData(j).NodeNo & ")"
                                        LogStream.WriteLine(ErrMsg)
                                        If tarpPreference.DebugPlot Then MsgBox(ErrMsg)

                                        If m <= UBound(tarpDataSets(l).OutputNodeList, 1) Then
                                            'Find the appropriate column of data
                                            If tarpDataSets(l).OutputNodeList(m).ToUpper = tarpStripCharts(k).SeriesData(j).NodeNo.ToUpper Then
                                                serCreated = True
                                            End If
                                            ' A stored node name that carries a leading minus sign
                                            ' also matches the requested node.
                                            If tarpDataSets(l).OutputNodeList(m).ToUpper = "-" & tarpStripCharts(k).SeriesData(j).NodeNo.ToUpper Then
                                                serCreated = True
                                            End If
                                        ElseIf m <= UBound(tarpDataSets(l).OutputNodeList, 1) + UBound(tarpDataSets(l).LocalGroupList, 1) + 1 Then
                                            ' A group matches only when its trimmed name equals
                                            ' NodeNo and the untrimmed entry equals a tarpGroups
                                            ' name indented by two spaces per level above 1. For
                                            ' example, a level-3 group must be stored with four
                                            ' leading spaces.
                                            If Trim(tarpDataSets(l).LocalGroupList(m - UBound(tarpDataSets(l).OutputNodeList, 1) - 1)).ToUpper = tarpStripCharts(k).SeriesData(j).NodeNo.ToUpper Then
                                                'Retrieve group values from GroupArray here
                                                For idx = 0 To tarpGroups.Count - 1
                                                    If tarpDataSets(l).LocalGroupList(m - UBound(tarpDataSets(l).OutputNodeList, 1) - 1).ToUpper = Space((tarpGroups(idx).GroupLevel - 1) * 2) & tarpGroups(idx).GroupName.ToUpper Then
                                                        serCreated = True
                                                        Exit For
                                                    End If
                                                Next
                                            End If
                                        Else
                                            'Local Params Required
                                            If Trim(tarpDataSets(l).LocalParameterList(m - UBound(tarpDataSets(l).OutputNodeList, 1) - 1 - UBound(tarpDataSets(l).LocalGroupList, 1) - 1)).ToUpper = tarpStripCharts(k).SeriesData(j).NodeNo.ToUpper Then
                                                For idx = 0 To tarpParameters.Count - 1
                                                    If tarpDataSets(l).LocalParameterList(m - UBound(tarpDataSets(l).OutputNodeList, 1) - 1 - UBound(tarpDataSets(l).LocalGroupList, 1) - 1).ToUpper = tarpParameters(idx).ParameterName.ToUpper Then
                                                        serCreated = True
                                                        Exit For
                                                    End If
                                                Next
                                            End If
                                        End If

                                        If serCreated Then
                                            ErrMsg = Format(Now, "hh:mm:ss") & ": Node and DataSet were found"
                                            LogStream.WriteLine(ErrMsg)
                                            If tarpPreference.DebugPlot Then MsgBox(ErrMsg)

                                            ' Positions below the upper bound of OutputNodeIndexes
                                            ' are turned into the data set's column index; any
                                            ' other position is used unchanged. Changing the loop
                                            ' counter here is harmless, because bln ends the m
                                            ' loop before it advances.
                                            If m < tarpDataSets(l).OutputNodeIndexes.GetUpperBound(0) Then
                                                m = tarpDataSets(l).OutputNodeIndexes(m)
                                            End If

                                            ErrMsg = Format(Now, "hh:mm:ss") & ": Defining Axis Titles"
                                            LogStream.WriteLine(ErrMsg)
                                            If tarpPreference.DebugPlot Then MsgBox(ErrMsg)

                                            ' Each distinct time unit is appended once, joined by
                                            ' " or ". Neither title is cleared between charts or
                                            ' strip charts, so text gathered earlier in the call
                                            ' also appears on later axes.
                                            tmpstring = "Time (" & tarpDataSets(l).ConversionUnits(0, tarpDataSets(l).ConvertTimeTo) & ")"
                                            If InStr(xAxisTitle, tmpstring) = 0 Then
                                                xAxisTitle = xAxisTitle & IIf(xAxisTitle <> "", " or ", "").ToString & tmpstring
                                            End If

                                            ' The y-axis label depends on the data set's source
                                            ' parameter: temperature for "T", heat or heat flux
                                            ' for names starting with Q (flux when the format is
                                            ' TSS and a second conversion is set), and conductance
                                            ' for names starting with G. Each label carries the
                                            ' units chosen by the matching conversion settings.
                                            If tarpDataSets(l).SourceParameter = "T" Then
                                                tmpstring = "Temp (" & tarpDataSets(l).ConversionUnits(1, tarpDataSets(l).ConvertParam1To) & ")"
                                            ElseIf tarpDataSets(l).SourceParameter Like "Q*" Then
                                                If tarpDataSets(l).SourceFormat = "TSS" And tarpDataSets(l).ConvertParam2From <> -1 Then
                                                    'Return heatflux values in WKH or KW, depending on the conversion setting
                                                    tmpstring = "Heat Flux(" & tarpDataSets(l).ConversionUnits(2, tarpDataSets(l).ConvertParam1To) & "/" & tarpDataSets(l).ConversionUnits(4, tarpDataSets(l).ConvertParam2To) & ")"
                                                Else
                                                    tmpstring = "Heat (" & tarpDataSets(l).ConversionUnits(2, tarpDataSets(l).ConvertParam1To) & ")"
                                                End If
                                            ElseIf tarpDataSets(l).SourceParameter Like "G*" Then
                                                tmpstring = "Lin Cond (" & tarpDataSets(l).ConversionUnits(2, tarpDataSets(l).ConvertParam1To) & ") or Rad Cond " _
                                                & "(" & tarpDataSets(l).ConversionUnits(3, tarpDataSets(l).ConvertParam2To) & ")"
                                            End If
                                            If InStr(yAxisTitle, tmpstring) = 0 Then
                                                yAxisTitle = yAxisTitle & IIf(yAxisTitle <> "", " or ", "").ToString & tmpstring
                                            End If


                                            ' n is increased before NewSeries, so
                                            ' SeriesCollection(n) is the series just created.
                                            n = n + 1

                                            ErrMsg = Format(Now, "hh:mm:ss") & ": Adding Series " & j
                                            LogStream.WriteLine(ErrMsg)
                                            If tarpPreference.DebugPlot Then MsgBox(ErrMsg)

                                            .SeriesCollection.NewSeries

                                            ErrMsg = Format(Now, "hh:mm:ss") & ": Series " & j & " added"
                                            LogStream.WriteLine(ErrMsg)
                                            If tarpPreference.DebugPlot Then MsgBox(ErrMsg)

                                            ser = .SeriesCollection(n)

                                            ' The label is chosen in this order: LabelText if set;
                                            ' otherwise the node's description when descriptions
                                            ' are enabled and BinarySearch finds NodeNo in
                                            ' DescriptionNodes; otherwise "Sheet:Node". A result
                                            ' of -1 means the node has no description.
                                            If tarpStripCharts(k).SeriesData(j).LabelText = "" Then
                                                If tarpStripCharts(k).UseDescriptionsAsLabels Then
                                                    If BinarySearch(tarpStripCharts(k).SeriesData(j).NodeNo, AdditionalFiles.DescriptionNodes, 0, -1, 0) = -1 Then
                                                        ser.Name = tarpStripCharts(k).SeriesData(j).SourceSheetName & _
                                                            ":" & tarpStripCharts(k).SeriesData(j).NodeNo
                                                    Else
                                                        ser.Name = AdditionalFiles.DescriptionValues(
                                                            BinarySearch(tarpStripCharts(k).SeriesData(j).NodeNo,
                                                                         AdditionalFiles.DescriptionNodes, 0, -1, 0))
                                                    End If
                                                Else
                                                    ser.Name = tarpStripCharts(k).SeriesData(j).SourceSheetName & _
                                                        ":" & tarpStripCharts(k).SeriesData(j).NodeNo
                                                End If
                                            Else
                                                ser.Name = tarpStripCharts(k).SeriesData(j).LabelText
                                            End If

                                            ErrMsg = Format(Now, "hh:mm:ss") & ": Defining Series " & j & " X and Y Values"
                                            LogStream.WriteLine(ErrMsg)
                                            If tarpPreference.DebugPlot Then MsgBox(ErrMsg)

                                            ' Ranges are written as row/column number references
                                            ' on the source sheet, using RowChar and ColChar. In
                                            ' transposed output, time steps run down rows: x comes
                                            ' from column 1+ColOffset and y from column
                                            ' m+2+ColOffset. Example: LastCycleStartFiltered 100,
                                            ' LeftColumnCount 3, ColOffset 1 and m 4 start at row
                                            ' 105, with x in column 2 and y in column 7.
                                            If tarpDataSets(l).TransposeOutput Then
                                                ser.XValues = "='" & tarpStripCharts(k).SeriesData(j).SourceSheetName & "'!" _
                                                                & RowChar & CType((tarpDataSets(l).LastCycleStartFiltered + LeftColumnCount + 2), String) _
                                                                & ColChar & CType(1 + ColOffset, String) _
                                                                & ":" & RowChar & CType((tarpDataSets(l).LastCycleEndFiltered + LeftColumnCount + 2), String) _
                                                                & ColChar & CType(1 + ColOffset, String)
                                                ser.Values = "='" & tarpStripCharts(k).SeriesData(j).SourceSheetName & "'!" _
                                                                & RowChar & CType((tarpDataSets(l).LastCycleStartFiltered + LeftColumnCount + 2), String) _
                                                                & ColChar & CType(m + 2 + ColOffset, String) _
                                                                & ":" & RowChar & CType((tarpDataSets(l).LastCycleEndFiltered + LeftColumnCount + 2), String) _
                                                                & ColChar & CType(m + 2 + ColOffset, String)
                                            Else
                                                ' Without transposition the layout is turned around:
                                                ' time steps run across columns starting at the same
                                                ' computed offset, x comes from row 1+ColOffset and
                                                ' the node's values from row m+2+ColOffset.
                                                ser.XValues = "='" & tarpStripCharts(k).SeriesData(j).SourceSheetName & "'!" _
                                                                & RowChar & CType(1 + ColOffset, String) _
                                                                & ColChar & CType((tarpDataSets(l).LastCycleStartFiltered + LeftColumnCount + 2), String) _
                                                                & ":" & RowChar & CType(1 + ColOffset, String) _
                                                                & ColChar & CType((tarpDataSets(l).LastCycleEndFiltered + LeftColumnCount + 2), String)
                                                ser.Values = "='" & tarpStripCharts(k).SeriesData(j).SourceSheetName & "'!" _
                                                                & RowChar & CType(m + 2 + ColOffset, String) _
                                                                & ColChar & CType((tarpDataSets(l).LastCycleStartFiltered + LeftColumnCount + 2), String) _
                                                                & ":" & RowChar & CType(m + 2 + ColOffset, String) _
                                                                & ColChar & CType((tarpDataSets(l).LastCycleEndFiltered + LeftColumnCount + 2), String)
                                            End If

                                            ErrMsg = Format(Now, "hh:mm:ss") & ": Series " & j & " X and Y Values defined"
                                            LogStream.WriteLine(ErrMsg)
                                            If tarpPreference.DebugPlot Then MsgBox(ErrMsg)

                                            ErrMsg = Format(Now, "hh:mm:ss") & ": Defining Series " & j & " line properties"
                                            LogStream.WriteLine(ErrMsg)
                                            If tarpPreference.DebugPlot Then MsgBox(ErrMsg)

                                            ' For Excel version 12, any density line type is
                                            ' replaced by "Solid" in the series settings
                                            ' themselves. The density rows of the shared
                                            ' xlLineTypes table are also rewritten with fixed
                                            ' codes, and these edits last for every later lookup
                                            ' in the session. The series is also given border
                                            ' colour 255.
                                            If ExcelVer = 12 Then
                                                If tarpStripCharts(k).SeriesData(j).Linetype.ToLower Like "*density" Then
                                                    'Check to see if a more appropriate Linestyle exists
                                                    tarpStripCharts(k).SeriesData(j).Linetype = "Solid"
                                                    For lt = 0 To xlLineTypes.GetUpperBound(0)
                                                        If xlLineTypes(lt, 0) = "High Density" Then
                                                            xlLineTypes(lt, 1) = "-4126"
                                                        ElseIf xlLineTypes(lt, 0) = "Med Density" Then
                                                            xlLineTypes(lt, 1) = "-4125"
                                                        ElseIf xlLineTypes(lt, 0) = "Low Density" Then
                                                            xlLineTypes(lt, 1) = "-4124"
                                                        End If
                                                    Next
                                                    ser.border.color = 255   'Needed because some
                                                    'display issues found with D version of Excel
                                                End If
                                            End If
                                            ' Each style lookup uses BinarySearch on column 0 of a
                                            ' two-column table and, when a row is found, applies
                                            ' the numeric code stored as text in column 1. When
                                            ' the lookup returns -1, Excel's current setting is
                                            ' left in place.
                                            s = BinarySearch(tarpStripCharts(k).SeriesData(j).Linetype, xlLineTypes, 0, 0)
                                            If s <> -1 Then ser.Border.LineStyle = CInt(xlLineTypes(s, 1))
                                            s = BinarySearch(tarpStripCharts(k).SeriesData(j).Color, xlColors, 0, 0)
                                            If s <> -1 Then ser.Border.ColorIndex = CInt(xlColors(s, 1))
                                            s = BinarySearch(tarpStripCharts(k).SeriesData(j).Weight, xlWeights, 0, 0)
                                            If s <> -1 Then ser.Border.Weight = CInt(xlWeights(s, 1))

                                            ' A frequency of 1 puts markers on every point through
                                            ' the series itself. Other frequencies are handled in
                                            ' the second pass, once the legend entry for the
                                            ' series exists.
                                            If tarpStripCharts(k).SeriesData(j).MarkerFrequency = 1 Then
                                                ErrMsg = Format(Now, "hh:mm:ss") & ": Defining Series " & j & " marker properties (1)"
                                                LogStream.WriteLine(ErrMsg)
                                                If tarpPreference.DebugPlot Then MsgBox(ErrMsg)

                                                s = BinarySearch(tarpStripCharts(k).SeriesData(j).MarkerType, xlSymbols, 0, 0)
                                                If s <> -1 Then
                                                    ser.MarkerStyle = CInt(xlSymbols(s, 1))
                                                    s = BinarySearch(tarpStripCharts(k).SeriesData(j).MarkerForeColor, xlColors, 0, 0)
                                                    If s <> -1 Then ser.MarkerForegroundColorIndex = CInt(xlColors(s, 1))
                                                    s = BinarySearch(tarpStripCharts(k).SeriesData(j).MarkerBackColor, xlColors, 0, 0)
                                                    If s <> -1 Then ser.MarkerBackgroundColorIndex = CInt(xlColors(s, 1))
                                                    ser.MarkerSize = tarpStripCharts(k).SeriesData(j).MarkerSize
                                                    ser.Shadow = tarpStripCharts(k).SeriesData(j).MarkerShadow
                                                    s = BinarySearch(tarpStripCharts(k).SeriesData(j).MarkerType, xlSymbols, 0, 0)
                                                    ser.MarkerStyle = CInt(xlSymbols(s, 1))
                                                End If
                                            End If

                                            ' bln records that the series was created; it ends
                                            ' both the m and l searches and tells the second pass
                                            ' to undo the count.
                                            bln = True
                                            ser = Nothing

                                        End If
                                        If bln Then Exit For
                                    Next
                                    If bln Then Exit For

                                    ' m reaches one past the loop's upper bound, that is the sum
                                    ' of the three upper bounds plus 3, only when no list entry
                                    ' matched.
                                    If m = tarpDataSets(l).OutputNodeList.GetUpperBound(0) + tarpDataSets(l).LocalGroupList.GetUpperBound(0) + tarpDataSets(l).LocalParameterList.GetUpperBound(0) + 3 Then
                                        'If not found, then msgbox to inform user
                                        MsgBox("DataSet was found, but specified node (" & tarpStripCharts(k).SeriesData(j).NodeNo & ") was not found in DataSet (" & tarpDataSets(l).SheetName & ")")
                                    End If
                                    ' Only the first data set with the matching sheet name is
                                    ' searched, whether or not the node was found in it.
                                    Exit For
                                End If
                            Next
                            ' l equals Count only when the loop finished without finding a data
                            ' set with that sheet name.
                            If l = tarpDataSets.Count Then
                                'If not found, then msgbox to inform user
                                MsgBox("DataSet was not found")
                            End If
                            ' The second pass finds the series again only to apply sparse markers.
                            ' It must land on the same entries as the first pass so that n points
                            ' at the right series and legend entry. Its node and group comparisons
                            ' ignore case, and nodes are read from OutputNodeList, as in the first pass.
                            If bln Then n = n - 1
                            ' Unlike the first search, this pass has no Exit For after a match; it
                            ' continues through every position and data set, and each match
                            ' increases n again.
                            bln = False
                            For l = 0 To tarpDataSets.Count - 1
                                If tarpDataSets(l).SheetName = tarpStripCharts(k).SeriesData(j).SourceSheetName Then
                                    'the sheet has the data
                                    For m = 0 To tarpDataSets(l).OutputNodeList.GetUpperBound(0) + tarpDataSets(l).LocalGroupList.GetUpperBound(0) + tarpDataSets(l).LocalParameterList.GetUpperBound(0) + 2
                                        serCreated = False
                                        If m <= UBound(tarpDataSets(l).OutputNodeList, 1) Then
                                            'Find the appropriate column of data
                                            If tarpDataSets(l).OutputNodeList(m).ToUpper = tarpStripCharts(k).SeriesData(j).NodeNo.ToUpper Then
                                                serCreated = True
                                            End If
                                            If tarpDataSets(l).OutputNodeList(m).ToUpper = "-" & tarpStripCharts(k).SeriesData(j).NodeNo.ToUpper Then
                                                serCreated = True
                                            End If
                                        ElseIf m <= UBound(tarpDataSets(l).OutputNodeList, 1) + UBound(tarpDataSets(l).LocalGroupList, 1) + 1 Then
                                            If Trim(tarpDataSets(l).LocalGroupList(m - UBound(tarpDataSets(l).OutputNodeList, 1) - 1)).ToUpper = tarpStripCharts(k).SeriesData(j).NodeNo.ToUpper Then
                                                'Retrieve group values from GroupArray here
                                                For idx = 0 To tarpGroups.Count - 1
                                                    If tarpDataSets(l).LocalGroupList(m - UBound(tarpDataSets(l).OutputNodeList, 1) - 1).ToUpper = Space((tarpGroups(idx).GroupLevel - 1) * 2) & tarpGroups(idx).GroupName.ToUpper Then
                                                        serCreated = True
                                                        Exit For
                                                    End If
                                                Next
                                            End If
                                        Else
                                            'Local Params Required
                                            For idx = 0 To tarpParameters.Count - 1
                                                If Not IsNothing(tarpDataSets(l).LocalParameterList(m - UBound(tarpDataSets(l).OutputNodeList, 1) - 1 - UBound(tarpDataSets(l).LocalGroupList, 1) - 1)) AndAlso _
                                                tarpDataSets(l).LocalParameterList(m - UBound(tarpDataSets(l).OutputNodeList, 1) - 1 - UBound(tarpDataSets(l).LocalGroupList, 1) - 1).ToUpper = tarpStripCharts(k).SeriesData(j).NodeNo.ToUpper Then
                                                    serCreated = True
                                                    Exit For
                                                End If
                                            Next
                                        End If

                                        If serCreated Then
                                            ' n is raised here in step with the first pass, so it
                                            ' again names the series and its legend entry.
                                            n = n + 1
                                            ErrMsg = Format(Now, "hh:mm:ss") & ": Defining Series " & j & " axis (Pri/Sec)"
                                            LogStream.WriteLine(ErrMsg)
                                            If tarpPreference.DebugPlot Then MsgBox(ErrMsg)

                                            ' Sparse markers: the legend key gets the full marker
                                            ' style. Then, within the series, only points 1, 1+F,
                                            ' 1+2F and so on (F being MarkerFrequency) keep a
                                            ' marker, and every other point has its marker style
                                            ' set to 0. With F = 3, points 1, 4 and 7 are marked.
                                            ' F = 0 makes the Mod raise a division error, which
                                            ' goes to Err_Handler.
                                            If tarpStripCharts(k).SeriesData(j).MarkerFrequency <> 1 Then
                                                ErrMsg = Format(Now, "hh:mm:ss") & ": Defining Series " & j & " marker properties (non 1)"
                                                LogStream.WriteLine(ErrMsg)
                                                If tarpPreference.DebugPlot Then MsgBox(ErrMsg)

                                                s = BinarySearch(tarpStripCharts(k).SeriesData(j).MarkerType, xlSymbols, 0, 0)
                                                If s <> -1 Then
                                                    ' The legend key is styled separately, because the
                                                    ' series itself keeps no series-wide marker style
                                                    ' when markers are sparse.
                                                    xaxis = Cht.Legend.LegendEntries(n).LegendKey
                                                    s = BinarySearch(tarpStripCharts(k).SeriesData(j).MarkerType, xlSymbols, 0, 0)
                                                    xaxis.MarkerStyle = CInt(xlSymbols(s, 1))
                                                    s = BinarySearch(tarpStripCharts(k).SeriesData(j).MarkerForeColor, xlColors, 0, 0)
                                                    If s <> -1 Then xaxis.MarkerForegroundColorIndex = CInt(xlColors(s, 1))
                                                    s = BinarySearch(tarpStripCharts(k).SeriesData(j).MarkerBackColor, xlColors, 0, 0)
                                                    If s <> -1 Then xaxis.MarkerBackgroundColorIndex = CInt(xlColors(s, 1))
                                                    xaxis.MarkerSize = tarpStripCharts(k).SeriesData(j).MarkerSize
                                                    xaxis.Shadow = tarpStripCharts(k).SeriesData(j).MarkerShadow
                                                    xaxis = Nothing
                                                    For idx = 1 To .SeriesCollection(n).Points.Count
                                                        If (idx - 1) Mod tarpStripCharts(k).SeriesData(j).MarkerFrequency = 0 Then
                                                            With .SeriesCollection(n).Points(idx)
                                                                s = BinarySearch(tarpStripCharts(k).SeriesData(j).MarkerType, xlSymbols, 0, 0)
                                                                .MarkerStyle = CInt(xlSymbols(s, 1))
                                                                s = BinarySearch(tarpStripCharts(k).SeriesData(j).MarkerForeColor, xlColors, 0, 0)
                                                                If s <> -1 Then .MarkerForegroundColorIndex = CInt(xlColors(s, 1))
                                                                s = BinarySearch(tarpStripCharts(k).SeriesData(j).MarkerBackColor, xlColors, 0, 0)
                                                                If s <> -1 Then .MarkerBackgroundColorIndex = CInt(xlColors(s, 1))
                                                                .MarkerSize = tarpStripCharts(k).SeriesData(j).MarkerSize
                                                                .Shadow = tarpStripCharts(k).SeriesData(j).MarkerShadow
                                                            End With
                                                        Else
                                                            .SeriesCollection(n).Points(idx).MarkerStyle = 0
                                                        End If
                                                    Next
                                                End If
                                            End If
                                        End If
                                    Next
                                End If
                            Next l
                            ErrMsg = Format(Now, "hh:mm:ss") & ": Adding Plot Title"
                            LogStream.WriteLine(ErrMsg)
                            If tarpPreference.DebugPlot Then MsgBox(ErrMsg)
                            If Trim(tarpStripCharts(k).Title) <> "" And False Then
                                .HasTitle = True
                                .ChartTitle.Text = tarpStripCharts(k).Title
                                .ChartTitle.Top = 1
                            End If
                            'reformat the titles and ticklabels for the x axis
                            .HasTitle = False
                            ' Errors from deleting a title that may not exist are ignored, and
                            ' normal handling is restored right after.
                            On Error Resume Next
                            .ChartTitle.Delete
                            On Error GoTo Err_Handler

                            ErrMsg = Format(Now, "hh:mm:ss") & ": Adding X Axis Properties"
                            LogStream.WriteLine(ErrMsg)
                            If tarpPreference.DebugPlot Then MsgBox(ErrMsg)

                            With .Axes(Excel.XlAxisType.xlCategory, Excel.XlAxisGroup.xlPrimary)
                                ' Only the bottom chart, or every chart when
                                ' ShowTimeAxisOnEachChart is set, shows the time title. The others
                                ' delete it, again ignoring errors, so that stacked charts share
                                ' one time label.
                                If tarpStripCharts(k).ShowTimeAxisOnEachChart Or i = tarpStripCharts(k).NoCharts Then
                                    .HasTitle = True
                                    .AxisTitle.Characters.Text = xAxisTitle
                                    .AxisTitle.Font.Size = 12
                                Else
                                    On Error Resume Next
                                    .AxisTitle.Delete
                                    On Error GoTo Err_Handler
                                End If
                                .TickLabels.Font.Size = 12

                                ' An x minimum of -100000 or maximum of 100000 means "use the
                                ' rounded computed limit". Any other value is used as given.
                                ' Automatic scaling is turned off either way.
                                If tarpStripCharts(k).XAxis.Minimum = -100000 Then
                                    .MinimumScaleIsAuto = False
                                    .MinimumScale = firstPeriod
                                Else
                                    .MinimumScaleIsAuto = False
                                    .MinimumScale = tarpStripCharts(k).XAxis.Minimum
                                End If
                                If tarpStripCharts(k).XAxis.Maximum = 100000 Then
                                    .MaximumScaleIsAuto = False
                                    .MaximumScale = lastPeriod
                                Else
                                    .MaximumScaleIsAuto = False
                                    .MaximumScale = tarpStripCharts(k).XAxis.Maximum
                                End If
                                .HasMajorGridlines = True
                                .MajorUnitIsAuto = False
                                .MajorUnit = Major
                                ' Minor gridlines are drawn only when Minor differs from Major;
                                ' equal units leave minor ticks on automatic with no minor
                                ' gridlines.
                                If Major <> Minor Then
                                    .HasMinorGridlines = True
                                    .MinorUnitIsAuto = False
                                    .MinorUnit = Minor
                                Else
                                    .HasMinorGridlines = False
                                    .MinorUnitIsAuto = True
                                End If
                                .MajorTickMark = Excel.Constants.xlMinusValues
                                .MinorTickMark = Excel.Constants.xlNone
                                ' Placing tick labels at the low end keeps them at the bottom of
                                ' the plot even when the value axis crosses elsewhere.
                                .TickLabelPosition = Excel.Constants.xlLow
                            End With

                            ErrMsg = Format(Now, "hh:mm:ss") & ": Adding Y Axis Properties"
                            LogStream.WriteLine(ErrMsg)
                            If tarpPreference.DebugPlot Then MsgBox(ErrMsg)

                            With .Axes(Excel.XlAxisType.xlValue, Excel.XlAxisGroup.xlPrimary)
                                .HasTitle = True
                                .AxisTitle.Characters.Text = yAxisTitle
                                .AxisTitle.Font.Size = 12
                                .TickLabels.Font.Size = 12
                                .MinimumScaleIsAuto = False
                                ' The y limits come from the rounded slot for this chart position,
                                ' so every series on chart i shares the range found across all
                                ' series whose ChartLocation is i.
                                .minimumscale = minValues(i)
                                .MaximumScaleIsAuto = False
                                .MaximumScale = maxValues(i)
                                .HasMajorGridlines = True
                                .MajorUnitIsAuto = True
                                .MajorTickMark = Excel.Constants.xlMinusValues
                                .MinorTickMark = Excel.Constants.xlNone
                                .TickLabelPosition = Excel.Constants.xlLow
                            End With

                            Dim counter As Object
                            ErrMsg = Format(Now, "hh:mm:ss") & ": Formatting Legend"
                            LogStream.WriteLine(ErrMsg)
                            If tarpPreference.DebugPlot Then MsgBox(ErrMsg)

                            ' counter starts at 1 for the first legend entry and ends as the
                            ' number of entries before the first one that lines up with entry 1's
                            ' Left position.
                            counter = 1
                            'Formating the plot with a full top legend
                            .HasLegend = True
                            With .Legend
                                .Position = Excel.XlLegendPosition.xlLegendPositionTop
                                .Font.Size = 9
                                .Left = 120
                                .Width = 490
                                .Border.LineStyle = Excel.XlLineStyle.xlLineStyleNone
                                'Finding out how many columns have been allocated to the legend (if it is large)
                                For j = 2 To .LegendEntries.Count
                                    If .LegendEntries(j).Left = .LegendEntries(1).Left Then
                                        'A new column has started
                                        Exit For
                                    End If
                                    counter = counter + 1
                                Next

                                ' The legend height is 30 points per line, with lines = ceiling(n
                                ' / counter). For example, 7 series at 3 per line gives Fix(7/3) =
                                ' 2 plus 1 for the remainder, so 3 lines and 90 points.
                                .Height = 30.0 * (Fix(n / counter) + IIf(n Mod counter = 0, 0, 1))
                                '--Note, the above equation works for 30 rows.
                                .Top = 1
                            End With

                            ErrMsg = Format(Now, "hh:mm:ss") & ": Formatting PlotArea"
                            LogStream.WriteLine(ErrMsg)
                            If tarpPreference.DebugPlot Then MsgBox(ErrMsg)

                            With .PlotArea
                                .Border.Weight = Excel.XlBorderWeight.xlThin
                                .Border.LineStyle = Excel.Constants.xlAutomatic
                                .Interior.ColorIndex = Excel.Constants.xlAutomatic
                                ' The plot area starts 10 points below the legend and fills the
                                ' rest of the chart area. It leaves room for the y-title font size
                                ' plus 5, and 12 more when this chart shows the time title.
                                ' Example: chart height 400, legend top 1 and height 60 give Top
                                ' 71 and Height 400-71-12-5 = 312, or 300 with the time title.
                                .Top = CInt(Cht.Legend.Top + Cht.Legend.Height + 10)
                                .Height = (Cht.ChartArea.Height - .Top) - Cht.Axes(Excel.XlAxisType.xlValue, Excel.XlAxisGroup.xlPrimary).axistitle.font.size - 5
                                If tarpStripCharts(k).ShowTimeAxisOnEachChart Or i = tarpStripCharts(k).NoCharts Then
                                    .Height = .Height - 12
                                End If
                                ' The plot width is 633 when dateStampNeeded is set and 656
                                ' otherwise.
                                .Width = IIf(dateStampNeeded, 633, 656)
                            End With

                        End With
                    End If
                Next
                ' A chart whose name already equals the strip chart's sheet name is left where it
                ' is. Otherwise it is moved onto Sht as an embedded chart, so it can be positioned
                ' as a shape.
                If Cht.Name.ToUpper <> tarpStripCharts(k).SheetName.ToUpper Then
                    Cht.Location(Excel.XlChartLocation.xlLocationAsObject, tarpStripCharts(k).SheetName)
                End If

                'Now size the chart to fit on the right length of the page
                plotWidth = 500         '625.56
                'Place the chart (and Title if necessary)
                If tarpStripCharts(k).Title <> "" Then
                    ' Shapes.item(i) is taken to be the chart just moved in, which holds as long
                    ' as Sht has no other shapes and charts are added in order of i. Each chart
                    ' gets an equal share of plotHeight.
                    Sht.Shapes.item(i).Left = 0
                    Sht.Shapes.item(i).Width = plotWidth
                    ' Example with a title and 3 charts: plotHeight is 734, so each chart is about
                    ' 244.67 high and chart 2 starts at 244.67 + 16 = 260.67. Without a title the
                    ' share is 250 and chart 2 starts at 250.
                    Sht.Shapes.item(i).Top = (i - 1) * (plotHeight / tarpStripCharts(k).NoCharts) + 16
                    Sht.Shapes.item(i).Height = plotHeight / tarpStripCharts(k).NoCharts
                Else
                    Sht.Shapes.item(i).Left = 0
                    Sht.Shapes.item(i).Width = plotWidth
                    Sht.Shapes.item(i).Top = (i - 1) * (plotHeight / tarpStripCharts(k).NoCharts)
                    Sht.Shapes.item(i).Height = plotHeight / tarpStripCharts(k).NoCharts
                End If
            Next

            ' Margins are in points, so 18 gives a quarter-inch border all round; centring places
            ' the stacked charts in the middle of the printed page.
            With Sht.PageSetup
                .LeftMargin = 18
                .RightMargin = 18
                .TopMargin = 18
                .BottomMargin = 18
                .HeaderMargin = 18
                .FooterMargin = 18
                .CenterHorizontally = True
                .CenterVertically = True
            End With

            If tarpStripCharts(k).Title <> "" Then
                ' Row 1 is set to about the 16 points reserved for the title above the first
                ' chart, and the bold title is centred across column A.
                Sht.Rows(1).RowHeight = 16.2
                Sht.Cells(1, 1).horizontalalignment = Excel.XlHAlign.xlHAlignCenter
                Sht.Cells(1, 1).Value = tarpStripCharts(k).Title
                Sht.Cells(1, 1).Font.Bold = True
                Sht.Cells(1, 1).Font.size = 14
            End If
            ErrMsg = Format(Now, "hh:mm:ss") & ": Plot " & tarpStripCharts(k).SheetName & " Created"
            LogStream.WriteLine(ErrMsg)
            If tarpPreference.DebugPlot Then MsgBox(ErrMsg)
        Next
        If FormOutput Then
            Progress.Visible = False
        End If

        ErrMsg = Format(Now, "hh:mm:ss") & ": All Plots Created"
        LogStream.WriteLine(ErrMsg)
        If tarpPreference.DebugPlot Then MsgBox(ErrMsg)
        ' Leaving here keeps the normal path out of Err_Handler.
        Exit Sub
Err_Handler:
        ' The message shows the last ErrMsg checkpoint and the strip chart at index k. Because
        ' Err_Handler is reached only through On Error, k always refers to the strip chart being
        ' processed when the error occurred.
        MsgBox("Error in tarpSession.CreateXLStripCharts" & vbCrLf & _
                "Last known checkpoint was " & ErrMsg & vbCrLf & _
                " on StripChart " & tarpStripCharts(k).SheetName & vbCrLf & _
                Err.Description & vbCrLf & _
                "at line number " & Err.Erl)
        LogStream.WriteLine("Error in tarpSession.CreateXLStripCharts" & vbCrLf & _
               "Last known checkpoint was " & ErrMsg & vbCrLf & _
               " on StripChart " & tarpStripCharts(k).SheetName & vbCrLf & _
               Err.Description & vbCrLf & _
               "at line number " & Err.Erl)
        If FormOutput Then
            Progress.Visible = False
        End If
        ' The error is not raised again; callers learn of the failure only through
        ' ErrorEncountered, and the charts made before the error stay in XLBook.
        ErrorEncountered = True
    End Sub

End Class
