' Rebuilds the whole session (data sets, plots, tables, groups and parameters) from a
' line-oriented text session file, and separately reloads groups and regenerates the group max/min
' parameters. ReadThermPlotSession first empties every collection, then reads the file line by
' line. The text before the first colon picks a section, and some sections go on to read a fixed
' number of following lines. Each new data set, plot or table is added under a placeholder name,
' and GetNodeFromName then finds the tree node with that placeholder text so it can be relabelled
' with the real sheet name. Renaming straight after each Add keeps at most one placeholder node in
' the tree at a time.
Option Explicit On
Option Infer On


Imports System.IO
Imports System.text
Partial Public Class tarpSession
    Inherits System.Windows.Forms.Control

    ''' <summary>
    ''' Replaces the current group tree with the groups in Filename, then rebuilds the max/min
    ''' parameters from the new groups. The old parameters are removed before MakeMaxMinParameters
    ''' runs, so they are never duplicated.
    ''' </summary>
    Public Sub LoadGroupsAndMakeMaxMinParams(ByVal Filename As String)
        Dim intCount As Integer
        Dim intCount1 As Integer

        'Delete all the existing groups, deepest level first
        For intCount = tarpGroups.Count - 1 To 0 Step -1
            ' Each pass removes one level only, from level 5 down to level 1, and walks backwards
            ' so that a removal does not shift indices still to be visited. Groups whose level is
            ' outside 1 to 5 are kept.
            If tarpGroups(intCount).GroupLevel = 5 Then
                tarpGroups.Remove(tarpGroups(intCount).GroupName, False)
            End If
        Next
        For intCount = tarpGroups.Count - 1 To 0 Step -1
            If tarpGroups(intCount).GroupLevel = 4 Then
                tarpGroups.Remove(tarpGroups(intCount).GroupName, False)
            End If
        Next
        For intCount = tarpGroups.Count - 1 To 0 Step -1
            If tarpGroups(intCount).GroupLevel = 3 Then
                tarpGroups.Remove(tarpGroups(intCount).GroupName, False)
            End If
        Next
        For intCount = tarpGroups.Count - 1 To 0 Step -1
            If tarpGroups(intCount).GroupLevel = 2 Then
                tarpGroups.Remove(tarpGroups(intCount).GroupName, False)
            End If
        Next
        For intCount = tarpGroups.Count - 1 To 0 Step -1
            If tarpGroups(intCount).GroupLevel = 1 Then
                tarpGroups.Remove(tarpGroups(intCount).GroupName, False)
            End If
        Next

        'Load the groups in the file
        tarpGroups.LoadGroupsFromFile(Filename)

        'Delete all the existing maxmin params
        For intCount = tarpParameters.Count - 1 To 0 Step -1
            ' The outer loop only checks whether at least one MaxGroup or MinGroup parameter
            ' exists. The inner loop does the actual removal of all of them.
            If tarpParameters(intCount).ParameterType = ParameterTypes.MaxGroup Or tarpParameters(intCount).ParameterType = ParameterTypes.MinGroup Then
                ' Scans the whole collection from the end, so every max/min parameter is removed
                ' wherever it sits, not only those at or below intCount.
                For intCount1 = tarpParameters.Count - 1 To 0 Step -1
                    If tarpParameters(intCount1).ParameterType = ParameterTypes.MaxGroup Or tarpParameters(intCount1).ParameterType = ParameterTypes.MinGroup Then
                        tarpParameters.Remove(tarpParameters(intCount1).ParameterName)
                    End If

                Next

                ' All matching parameters are already gone and the indices have shifted, so the
                ' outer scan must stop here.
                Exit For
            End If
        Next

        'Make the new ones
        tarpParameters.MakeMaxMinParameters(tarpGroups)

    End Sub

    ''' <summary>
    ''' Loads a session file into the session collections. The file is read strictly in order, so
    ''' the line counts each section consumes must match the writer's layout exactly. End of file at
    ''' any point, even partway through a section, jumps to ExitSub and keeps whatever was read so
    ''' far.
    ''' </summary>
    Public Sub ReadThermPlotSession(ByVal SessionFile As String)
        Dim intCount As Integer
        Dim intNumOfCases As Integer
        Dim strSection As String
        Dim strStreamIn As String
        Dim arrStreamIn() As String
        Dim Value As String
        Dim arrSeries() As String
        Dim strSeries As String
        Dim arrSeriesData() As String
        Dim intDummy As Integer

        Dim intNumofPlotSeries As Integer

        ' Any runtime error, such as a bad CBool, CInt or CSng conversion or a Substring out of
        ' range, jumps to Err_Handler. Collections stay partly filled and the rest of the file is
        ' not read.
        On Error GoTo Err_Handler

        Dim strStatusInfo As String

        'Read the plot session and set all the parameters
        strStatusInfo = Format(Now, "hh:mm:ss") + ": " + "Reading Session file"
        ' strStatusInfo is updated before each stage even when nothing is shown, because
        ' Err_Handler reports it as the last checkpoint reached.
        If tarpPreference.DebugGUI Then MsgBox(strStatusInfo)

        Cursor.Current = Cursors.WaitCursor

        strStatusInfo = Format(Now, "hh:mm:ss") + ": " + "Opening TextStream"
        If tarpPreference.DebugGUI Then MsgBox(strStatusInfo)
        ' The stream is opened before anything is cleared, so a file that cannot be opened leaves
        ' the current session untouched.
        Dim tsStreamIn = OpenStreamReader(SessionFile, True, True, True)
        If IsNothing(tsStreamIn) Then
            MsgBox("Error creating TextStream for reading TARP Session File:" & vbNewLine & SessionFile)
            Exit Sub
        End If

        strStatusInfo = Format(Now, "hh:mm:ss") + ": " + "TextStream Opened"
        If tarpPreference.DebugGUI Then MsgBox(strStatusInfo)

        With Me

            strStatusInfo = Format(Now, "hh:mm:ss") + ": " + "Removing Existing DataSets"
            If tarpPreference.DebugGUI Then MsgBox(strStatusInfo)

            ' Removes by sheet name, walking backwards so each index stays valid as items are
            ' removed.
            For intCount = tarpDataSets.Count - 1 To 0 Step -1
                tarpDataSets.Remove(tarpDataSets(intCount).SheetName)
            Next intCount

            strStatusInfo = Format(Now, "hh:mm:ss") + ": " + "Removing Existing Plots"
            If tarpPreference.DebugGUI Then MsgBox(strStatusInfo)

            For intCount = tarpPlots.Count - 1 To 0 Step -1
                tarpPlots.Remove(tarpPlots(intCount).SheetName)
            Next intCount

            strStatusInfo = Format(Now, "hh:mm:ss") + ": " + "Removing Existing Tables"
            If tarpPreference.DebugGUI Then MsgBox(strStatusInfo)

            For intCount = tarpTables.Count - 1 To 0 Step -1
                tarpTables.Remove(tarpTables(intCount).SheetName)
            Next intCount

            strStatusInfo = Format(Now, "hh:mm:ss") + ": " + "Removing Existing Groups"
            If tarpPreference.DebugGUI Then MsgBox(strStatusInfo)

            For intCount = tarpGroups.Count - 1 To 0 Step -1
                tarpGroups.Remove(tarpGroups(intCount).GroupName, True)
            Next intCount

            strStatusInfo = Format(Now, "hh:mm:ss") + ": " + "Removing Existing Preferences"
            If tarpPreference.DebugGUI Then MsgBox(strStatusInfo)

            For intCount = tarpParameters.Count - 1 To 0 Step -1
                tarpParameters.Remove(tarpParameters(intCount).ParameterName)
            Next intCount
        End With

        strStatusInfo = Format(Now, "hh:mm:ss") + ": " + "Entering Main Loop"
        If tarpPreference.DebugGUI Then MsgBox(strStatusInfo)

        'Read the file
        Do
            With Me
                'Read the next line
                strStreamIn = tsStreamIn.ReadLine

                ' ReadLine returns Nothing only at end of stream, which ends the load normally.
                If IsNothing(strStreamIn) Then GoTo ExitSub

                'Mark the section we are in
                If strStreamIn.IndexOf(":") = -1 Then
                    ' A line with no colon is a section header on its own. Value is left as it was
                    ' on the previous line.
                    strSection = strStreamIn.Trim
                Else
                    ' Splits on the first colon only. For example, "Desc File: C:\x.txt" gives the
                    ' section "Desc File" and the value "C:\x.txt".
                    strSection = strStreamIn.Substring(0, (strStreamIn.IndexOf(":"))).Trim
                    Value = strStreamIn.Substring(strStreamIn.IndexOf(":") + 1).Trim
                End If

                ' Headers with an empty Case, and any unknown header, are read and ignored, so
                ' those lines are skipped without error.
                Select Case strSection
                    Case "Inc Min Max"

                    Case "Inc Desc"
                        ' CBool needs a value text that converts to Boolean. Anything else raises
                        ' an error and ends the load.
                        tarpWorkBookProperties.IncludeDescription = CBool(Value)
                    Case "Transpose Output"
                    Case "Update Existing"
                        tarpWorkBookProperties.UpdateExistingWorkbook = CBool(Value)
                    Case "Use Groups"
                    Case "Inc Heatmaps"
                        tarpWorkBookProperties.HeatMap = CBool(Value)
                    Case "No. of Cases"
                        'Read a line for each name/format pair
                        intNumOfCases = CInt(Value)
                        ' Each case takes exactly seven lines: source file, format, sheet name,
                        ' then four ignored lines.
                        For intCount = 1 To intNumOfCases
                            tarpDataSets.Add("NewDataSet")
                            With tarpDataSets(tarpDataSets.Count - 1)
                                strStreamIn = tsStreamIn.ReadLine
                                If IsNothing(strStreamIn) Then GoTo ExitSub

                                ' The fixed Substring offsets strip each line's label prefix. A
                                ' line shorter than the offset raises an error.
                                .SourceFile = strStreamIn.Substring(5).Trim
                                'Read the next line for the data format
                                strStreamIn = tsStreamIn.ReadLine
                                If IsNothing(strStreamIn) Then GoTo ExitSub

                                .SourceFormat = strStreamIn.Substring(7).Trim
                                ' SourceParameter must be taken before SourceFormat is cut down.
                                ' For "CSV-Temp", SourceParameter becomes "Temp" and SourceFormat
                                ' becomes "CSV". A format with no hyphen fails on the second
                                ' Substring.
                                .SourceParameter = .SourceFormat.Substring(.SourceFormat.IndexOf("-") + 1)
                                .SourceFormat = .SourceFormat.Substring(0, .SourceFormat.IndexOf("-"))

                                'Get the sheet name
                                strStreamIn = tsStreamIn.ReadLine
                                If IsNothing(strStreamIn) Then GoTo ExitSub

                                ' The sheet name becomes both the data set's key for later removal
                                ' and the text of its tree node.
                                .SheetName = strStreamIn.Substring(6).Trim

                                'Ignore the next four lines
                                strStreamIn = tsStreamIn.ReadLine
                                ' These four lines are read only to keep the reader aligned with
                                ' the next section.
                                If IsNothing(strStreamIn) Then GoTo ExitSub

                                strStreamIn = tsStreamIn.ReadLine
                                If IsNothing(strStreamIn) Then GoTo ExitSub

                                strStreamIn = tsStreamIn.ReadLine
                                If IsNothing(strStreamIn) Then GoTo ExitSub

                                strStreamIn = tsStreamIn.ReadLine
                                If IsNothing(strStreamIn) Then GoTo ExitSub

                            End With

                            ' Renames the placeholder node right away, so the next "NewDataSet"
                            ' lookup finds the next new item and not this one.
                            GetNodeFromName("NewDataSet").Text = tarpDataSets(tarpDataSets.Count - 1).SheetName

                        Next intCount

                    Case "Desc File"
                        AdditionalFiles.InputFileA = Value
                    Case "LimitFile"
                        AdditionalFiles.LimitFile = Value
                    Case "Plot"
                        'Get the number of plotseries
                        strStreamIn = tsStreamIn.ReadLine
                        ' The line after "Plot" lists the series as comma-separated "sheet:node
                        ' (Pri)" or "sheet:node (Sec)" entries.
                        If IsNothing(strStreamIn) Then GoTo ExitSub
                        tarpPlots.Add("NewPlot")
                        With tarpPlots(tarpPlots.Count - 1)
                            ' intNumOfCases is reused here as the number of series fields parsed
                            ' from this line, so the data set count is overwritten.
                            arrStreamIn = Common.ParseString(strStreamIn, ",", intNumOfCases, True)
                            ' SeriesData is used from index 1 to N, and index 0 stays empty.
                            ReDim .SeriesData(intNumOfCases)
                            ' Example: "Case1:1203 (Pri)" gives the sheet name "Case1" and
                            ' PrimaryAxis True. Removing the last five characters leaves
                            ' "Case1:1203", so NodeNo is "1203". Any entry without "(Pri)" is
                            ' placed on the secondary axis.
                            For intCount = 1 To intNumOfCases
                                'Get the sheet name, plot tag, and primary/secondary axis.
                                .SeriesData(intCount) = New tarpPlotCollection.tarpPlotSeries
                                'Get the sheet name
                                .SeriesData(intCount).SourceSheetName = arrStreamIn(intCount - 1).Substring(0, arrStreamIn(intCount - 1).IndexOf(":"))
                                'Check if its a primary test
                                If arrStreamIn(intCount - 1).IndexOf("(Pri)") = -1 Then
                                    .SeriesData(intCount).PrimaryAxis = False
                                Else
                                    .SeriesData(intCount).PrimaryAxis = True
                                End If
                                'Remove the (Pri)/(Sec) part of the title
                                arrStreamIn(intCount - 1) = arrStreamIn(intCount - 1).Substring(0, arrStreamIn(intCount - 1).Length - 5).Trim
                                'The session file plot details hold just the node number
                                '   after the sheet name
                                .SeriesData(intCount).NodeNo = arrStreamIn(intCount - 1).Substring(arrStreamIn(intCount - 1).IndexOf(":") + 1).Trim
                            Next intCount

                            'Get the Plot Title
                            strStreamIn = tsStreamIn.ReadLine
                            If IsNothing(strStreamIn) Then GoTo ExitSub
                            .Title = strStreamIn.Trim

                            'Get the X Axis
                            strStreamIn = tsStreamIn.ReadLine
                            If IsNothing(strStreamIn) Then GoTo ExitSub
                            arrStreamIn = Common.ParseString(strStreamIn, ",", intDummy, True)
                            ' Fields 0 to 3 are the minimum, maximum, major division and minor
                            ' division.
                            .XAxis.Minimum = CSng(arrStreamIn(0))
                            .XAxis.Maximum = CSng(arrStreamIn(1))
                            .XAxis.MajorDivision = CSng(arrStreamIn(2))
                            .XAxis.MinorDivision = CSng(arrStreamIn(3))

                            'Get the primary axis
                            strStreamIn = tsStreamIn.ReadLine
                            If IsNothing(strStreamIn) Then GoTo ExitSub
                            arrStreamIn = Common.ParseString(strStreamIn, ",", intDummy, True)
                            .YAxisPrimary.Minimum = CSng(arrStreamIn(0))
                            .YAxisPrimary.Maximum = CSng(arrStreamIn(1))
                            .YAxisPrimary.MajorDivision = CSng(arrStreamIn(2))
                            .YAxisPrimary.MinorDivision = CSng(arrStreamIn(3))

                            'Get the secondary axis if there is one
                            If intDummy > 5 Then
                                ' On this line the primary axis uses fields 0 to 3 and the
                                ' secondary axis fields 5 to 8, with field 4 skipped. A line of
                                ' five or fewer fields leaves the secondary axis unchanged.
                                .YAxisSecondary.Minimum = CSng(arrStreamIn(5))
                                .YAxisSecondary.Maximum = CSng(arrStreamIn(6))
                                .YAxisSecondary.MajorDivision = CSng(arrStreamIn(7))
                                .YAxisSecondary.MinorDivision = CSng(arrStreamIn(8))
                            End If

                            'Get the sheet name
                            strStreamIn = tsStreamIn.ReadLine
                            If IsNothing(strStreamIn) Then GoTo ExitSub
                            ' The plot's sheet name line, which also becomes the tree node label.
                            .SheetName = strStreamIn.Trim

                            'Get the series parameters
                            strStreamIn = tsStreamIn.ReadLine
                            If IsNothing(strStreamIn) Then GoTo ExitSub
                            arrSeries = Common.ParseString(strStreamIn, ",", intNumofPlotSeries, True)
                            ' One comma field per series, matched by position to SeriesData from
                            ' index 1. An empty field means defaults. Otherwise it holds nine
                            ' semicolon-separated pen values.
                            For intCount = 1 To intNumofPlotSeries
                                'If the pen is not defined then set all the parameters
                                'to Default
                                If arrSeries(intCount - 1) = "" Then
                                    With .SeriesData(intCount)
                                        ' These defaults stand for a pen that was not written to
                                        ' the session.
                                        .Linetype = "Solid"
                                        .Color = "Default"
                                        .Weight = "Thin"
                                        .MarkerType = "None"
                                        .MarkerForeColor = "Default"
                                        .MarkerBackColor = "Default"
                                        .MarkerSize = 3
                                        .MarkerFrequency = 1
                                        .MarkerShadow = False
                                    End With
                                Else
                                    strSeries = arrSeries(intCount - 1).ToString
                                    arrSeriesData = Common.ParseString(strSeries, ";", intDummy, True)
                                    With .SeriesData(intCount)
                                        ' Field order is line type, colour, weight, marker type,
                                        ' fore colour, back colour, size, shadow, frequency. Size
                                        ' and frequency must fit in a Byte.
                                        .Linetype = arrSeriesData(0)
                                        .Color = arrSeriesData(1)
                                        .Weight = arrSeriesData(2)
                                        .MarkerType = arrSeriesData(3)
                                        .MarkerForeColor = arrSeriesData(4)
                                        .MarkerBackColor = arrSeriesData(5)
                                        .MarkerSize = CByte(arrSeriesData(6))
                                        ' Only the exact text "No_Shadow" turns the shadow off,
                                        ' and any other text turns it on.
                                        .MarkerShadow = CBool(IIf(arrSeriesData(7) = "No_Shadow", False, True))
                                        .MarkerFrequency = CByte(arrSeriesData(8))
                                    End With
                                End If
                            Next intCount
                        End With

                        ' Renames the "NewPlot" placeholder node so later lookups do not hit it
                        ' again.
                        GetNodeFromName("NewPlot").Text = tarpPlots(tarpPlots.Count - 1).SheetName

                    Case "Table"
                        'Get the tables node numbers
                        strStreamIn = tsStreamIn.ReadLine
                        If IsNothing(strStreamIn) Then
                            GoTo ExitSub
                        End If
                        ' A table takes seven lines in order: node numbers, parameters, source
                        ' sheets, two conditional-format lines, formatting flags and the
                        ' description.
                        tarpTables.Add("NewTable")
                        With tarpTables(tarpTables.Count - 1)
                            arrStreamIn = Common.ParseString(strStreamIn, ",", intDummy, True)
                            ' As with the plot series, each array is sized to the field count and
                            ' filled from index 1, leaving index 0 empty.
                            ReDim .NodeNos(intDummy)
                            For intCount = 0 To intDummy - 1
                                .NodeNos(intCount + 1) = arrStreamIn(intCount)
                            Next

                            'Get the variables
                            strStreamIn = tsStreamIn.ReadLine
                            If IsNothing(strStreamIn) Then
                                GoTo ExitSub
                            End If
                            arrStreamIn = Common.ParseString(strStreamIn, ",", intDummy, True)
                            ReDim .Parameters(intDummy)
                            For intCount = 0 To intDummy - 1
                                .Parameters(intCount + 1) = arrStreamIn(intCount)
                            Next
                            'Get the tables source sheets
                            strStreamIn = tsStreamIn.ReadLine
                            If IsNothing(strStreamIn) Then
                                GoTo ExitSub
                            End If
                            arrStreamIn = Common.ParseString(strStreamIn, ",", intDummy, True)
                            ReDim .SourceSheets(intDummy)
                            For intCount = 0 To intDummy - 1
                                .SourceSheets(intCount + 1) = arrStreamIn(intCount)
                            Next
                            'Get the first set of conditional formats
                            strStreamIn = tsStreamIn.ReadLine
                            If IsNothing(strStreamIn) Then
                                GoTo ExitSub
                            End If
                            arrStreamIn = Common.ParseString(strStreamIn, ",", intDummy, True)
                            ReDim .Conditional1(intDummy)
                            For intCount = 0 To intDummy - 1
                                If arrStreamIn(intCount).Trim <> "" Then
                                    ' Inserts "+0" before the first "=" and appends ";0". For
                                    ' example, "GT=100" becomes "GT+0=100;0". Blank entries are
                                    ' stored as they are, and a non-blank entry with no "=" raises
                                    ' an error.
                                    arrStreamIn(intCount) = arrStreamIn(intCount).Substring(0, arrStreamIn(intCount).IndexOf("=")) & "+0" & _
                                        arrStreamIn(intCount).Substring(arrStreamIn(intCount).IndexOf("=")) & ";0"
                                End If
                                .Conditional1(intCount + 1) = arrStreamIn(intCount)
                            Next
                            'Get the second set of conditional formats
                            strStreamIn = tsStreamIn.ReadLine
                            If IsNothing(strStreamIn) Then
                                GoTo ExitSub
                            End If
                            arrStreamIn = Common.ParseString(strStreamIn, ",", intDummy, True)
                            ReDim .Conditional2(intDummy)
                            For intCount = 0 To intDummy - 1
                                If arrStreamIn(intCount).Trim <> "" Then
                                    arrStreamIn(intCount) = arrStreamIn(intCount).Substring(0, arrStreamIn(intCount).IndexOf("=")) & "+0" & _
                                        arrStreamIn(intCount).Substring(arrStreamIn(intCount).IndexOf("=")) & ";0"
                                End If
                                .Conditional2(intCount + 1) = arrStreamIn(intCount)
                            Next
                            'Get the Formatting Options
                            strStreamIn = tsStreamIn.ReadLine
                            If IsNothing(strStreamIn) Then
                                GoTo ExitSub
                            End If

                            ' Each flag is true when its keyword appears anywhere in the line, so
                            ' order and separators do not matter.
                            If strStreamIn.IndexOf("Borders") <> -1 Then
                                .FormatBorders = True
                            Else
                                .FormatBorders = False
                            End If

                            If strStreamIn.IndexOf("AreBold") <> -1 Then
                                .ConditionalsAreBold = True
                            Else
                                .ConditionalsAreBold = False
                            End If

                            If strStreamIn.IndexOf("SheetsOnTop") <> -1 Then
                                .SheetsOnTop = True
                            Else
                                .SheetsOnTop = False
                            End If

                            If strStreamIn.IndexOf("RepeatHeaders") <> -1 Then
                                .RepeatHeaders = True
                            Else
                                .RepeatHeaders = False
                            End If

                            'Get the table Description
                            strStreamIn = tsStreamIn.ReadLine
                            If IsNothing(strStreamIn) Then
                                GoTo ExitSub
                            End If

                            ' The description line is stored untrimmed as the table's sheet name
                            ' and node label.
                            .SheetName = strStreamIn

                        End With
                        GetNodeFromName("NewTable").Text = tarpTables(tarpTables.Count - 1).SheetName

                    Case "Group"
                        'Get the group name
                        strStreamIn = tsStreamIn.ReadLine
                        If IsNothing(strStreamIn) Then
                            GoTo ExitSub
                        End If
                        arrStreamIn = Common.ParseString(strStreamIn, ",", intDummy, True)
                        ' The first comma field is the group name, and the group is always added
                        ' under "Root".
                        tarpGroups.Add(arrStreamIn(0), "Root", False)
                        'Get the group information
                        With tarpGroups(tarpGroups.Count - 1)
                            ' Sized so the remaining fields fill indices 1 to count-1, with index
                            ' 0 left empty. A line with only a name gives a single empty slot.
                            ReDim .NodesInGroup(intDummy - 1)
                            For intCount = 1 To intDummy - 1
                                .NodesInGroup(intCount) = arrStreamIn(intCount)
                            Next
                        End With


                    ' Blank lines are read and skipped.
                    Case ""
                    Case Else
                End Select
            End With
        Loop
ExitSub:
        ' Reached at end of stream, either between sections or partway through one.
        tsStreamIn.Close()

        strStatusInfo = Format(Now, "hh:mm:ss") + ": " + "Session File Read"
        If tarpPreference.DebugGUI Then MsgBox(strStatusInfo)


        Exit Sub
Err_Handler:
        ' Closes the stream if it was opened. The message reports the last checkpoint and the last
        ' line read to show where parsing stopped.
        If Not IsNothing(tsStreamIn) Then tsStreamIn.Close()
        MsgBox("Error occurred in tarpSession.ReadThermPlotSession" & vbNewLine & _
                "Last known checkpoint was " & strStatusInfo & vbNewLine & _
                "Last line read was " & strStreamIn & vbNewLine & _
                Err.Description & vbNewLine & _
                "Please contact Northwind Support at support@northwind.example")
    End Sub

    ''' <summary>
    ''' Returns the first tree node, in depth-first order, whose text equals NodeName, or Nothing if
    ''' no node matches. Because it returns the first match, duplicate labels resolve to whichever
    ''' appears earliest in the tree.
    ''' </summary>
    Private Shared Function GetNodeFromName(ByVal NodeName As String) As System.Windows.Forms.TreeNode
        ' With no tree attached, it warns and returns Nothing.
        If IsNothing(TreeViewControl) Then MsgBox("No TreeView object defined for Session") : Exit Function

        Dim tvn As TreeNode = Nothing
        ' The search starts at the first root node. An empty tree makes this access fail.
        Dim tvnTemp As TreeNode = TreeViewControl.Nodes(0)

        ' The first root node is checked here as a shortcut, then the loop handles the rest of the
        ' tree.
        If tvnTemp.Text = NodeName Then
            tvn = tvnTemp
        Else
            ' Walks the tree in pre-order: it goes down to the first child when there is one,
            ' across to the next sibling when not, and up to an ancestor's next sibling after the
            ' last child of a group.
            Do While True
                If IsNothing(tvnTemp) Then Exit Do

                If tvnTemp.Text = NodeName Then
                    tvn = tvnTemp
                    Return tvn
                ElseIf tvnTemp.GetNodeCount(False) <> 0 Then   'Check if there are any subgroups
                    ' Children are searched before the node's own siblings.
                    tvnTemp = tvnTemp.FirstNode
                ElseIf tvnTemp Is TreeViewControl.Nodes(TreeViewControl.GetNodeCount(False) - 1) Then
                    ' A childless node that is the last root node means the whole tree has been
                    ' visited without a match.
                    MsgBox(NodeName & " not found")
                    Return tvn
                ElseIf Not IsNothing(tvnTemp.Parent) AndAlso tvnTemp Is tvnTemp.Parent.LastNode Then
                    'Last node of its group, so move on to the next node further up the tree
                    If IsNothing(tvnTemp.NextNode) Then
                        If IsNothing(tvnTemp.Parent) Then
                            Debugger.Break()
                        ElseIf Not IsNothing(tvnTemp.Parent.NextNode) Then
                            ' The last child of a group moves on to the next sibling of the
                            ' nearest ancestor that has one. The first four ancestor levels are
                            ' checked explicitly.
                            tvnTemp = tvnTemp.Parent.NextNode
                        ElseIf Not IsNothing(tvnTemp.Parent.Parent) AndAlso Not IsNothing(tvnTemp.Parent.Parent.NextNode) Then
                            tvnTemp = tvnTemp.Parent.Parent.NextNode
                        ElseIf Not IsNothing(tvnTemp.Parent.Parent) AndAlso Not IsNothing(tvnTemp.Parent.Parent.Parent) AndAlso Not IsNothing(tvnTemp.Parent.Parent.Parent.NextNode) Then
                            tvnTemp = tvnTemp.Parent.Parent.Parent.NextNode
                        ElseIf Not IsNothing(tvnTemp.Parent.Parent) AndAlso Not IsNothing(tvnTemp.Parent.Parent.Parent) AndAlso Not IsNothing(tvnTemp.Parent.Parent.Parent.Parent) AndAlso Not IsNothing(tvnTemp.Parent.Parent.Parent.Parent.NextNode) Then
                            tvnTemp = tvnTemp.Parent.Parent.Parent.Parent.NextNode
                        Else
                            'Walk up until an ancestor has a next node; Nothing ends the search
                            tvnTemp = tvnTemp.Parent
                            ' Deeper trees climb one parent at a time. Running out of ancestors
                            ' sets tvnTemp to Nothing and ends the search.
                            Do While Not IsNothing(tvnTemp) AndAlso IsNothing(tvnTemp.NextNode)
                                tvnTemp = tvnTemp.Parent
                            Loop
                            If Not IsNothing(tvnTemp) Then tvnTemp = tvnTemp.NextNode
                        End If
                    Else
                        tvnTemp = tvnTemp.NextNode
                    End If
                Else
                    ' A node with no children that is not the last in its group steps to its next
                    ' sibling.
                    tvnTemp = tvnTemp.NextNode
                End If
            Loop
            ' Reached only when the walk ran off the tree, so tvn is still Nothing here.
            If IsNothing(tvn) Then MsgBox("Node Name not found in " & TreeViewControl.Name)

        End If

        ' The result is a match from the first-root shortcut, or Nothing.
        Return tvn
    End Function
End Class
