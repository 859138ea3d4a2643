' Adds to tarpSession a routine that turns heat flow data into one formatted Excel worksheet per
' subnetwork, plus two plain holders for workbook options and input file settings.
' MakeStaticHeatMap loads and prepares HeatMapData once, then for each subnetwork fills
' HeatFlowData through SetHeatFlowData. It writes three pipe-delimited slices of that table in
' turn to a single scratch file and pulls each slice into the same sheet with a temporary text
' query table. It stacks the slices down the sheet and then draws borders whose positions come
' from the row and column counts kept while writing. It reads shared values defined on the
' enclosing session: HeatMapData, SheetName, TARPScratchDirectory, LogFile, HomePath and
' TARPDebug.
Option Strict Off
Option Explicit On

Imports System.Runtime.InteropServices
Imports ExcelApp = Microsoft.Office.Interop.Excel
Imports Microsoft.Office.Interop
Imports System.Math
Imports Common

Partial Public Class tarpSession
    Inherits Control

    Partial Public Class tarpStaticHeatMapCollection
        Inherits CollectionBase

        Partial Public Class tarpStaticHeatMap

            ''' <summary>
            ''' Builds one worksheet per subnetwork in XLBook, each holding three stacked tables of
            ''' HeatFlowData. HeatFlowData columns 3 and 4 go into every table, and the columns from
            ''' 5 onward are split by position within each group of three: columns 7, 10, 13… go
            ''' into the first table, 5, 8, 11… into the second and 6, 9, 12… into the third.
            ''' Example: with column bound 10 and row bound 8, the first table holds columns 3, 4, 7
            ''' and 10 and rows 0–8, giving i = 4 and k = 9. The second table holds columns 3, 4, 5
            ''' and 8 and rows 0, 1 and 6–8, placed at row 11. The third holds columns 3, 4, 6 and 9
            ''' and rows 0 and 6–8, placed at row 17.
            ''' </summary>
            Public Sub MakeStaticHeatMap(ByRef XLBook As ExcelApp.Workbook, Optional ByVal FormOutput As Boolean = False, Optional ByVal Status As StatusBar = Nothing, Optional ByVal Progress As ProgressBar = Nothing)
                Dim LineA As String
                Dim LineB As String
                Dim LineC As String
                Dim DataStartCol As Byte
                Dim round As Integer
                Dim currentTithonian As Integer
                Dim outputfile As StreamWriterPlus
                Dim OutFileName As String
                Dim Base As FSO2
                Dim iData1 As Integer
                Dim iData2 As Integer
                Dim iData3 As Integer
                Dim j As Byte
                Dim i As Integer
                Dim k As Integer
                Dim XLSheet As ExcelApp.Worksheet
                With HeatMapData
                    ' The preparation calls run in this order, once, before any sheet is made:
                    ' load, links, group heat flows, then the temperature groups and their
                    ' parameters.
                    .LoadData(True, Status, Progress, Nothing)
                    .MakeCondLinks(True)
                    .MakeGroupHeatFlows()
                    .Temps.CalculateLocalGroupsAndParameters()
                    ' Heats is given the LocalGroups that Temps has just computed, so its
                    ' parameters are calculated over the same groups; this assignment must come
                    ' before Heats.CalculateLocalGroupsAndParameters.
                    .Heats.LocalGroups = .Temps.LocalGroups
                    .Heats.CalculateLocalGroupsAndParameters()

                    ' Starts at index 1, so element 0 of NodeSubNetwork never gets a sheet.
                    For iData2 = 1 To .NodeSubNetwork.GetUpperBound(0)

                        LineB = ""
                        LineC = ""

                        ' Matches a local group to the subnetwork by name, ignoring case; the loop
                        ' does not stop at a match, so if several groups match, the last one sets
                        ' LineC and DataStartCol.
                        For iData1 = 0 To .Temps.LocalGroups.Count - 1
                            If .Temps.LocalGroups(iData1).GroupName.ToUpper = .NodeSubNetwork(iData2).ToUpper Then
                                LineC = .Temps.LocalGroups(iData1).GroupName
                                DataStartCol = .Temps.LocalGroups(iData1).GroupLevel
                            End If
                        Next

                        ' Exactly one of LineB and LineC is non-empty: a matched group passes its
                        ' name as LineC, otherwise the raw subnetwork name goes in LineB.
                        ' DataStartCol is not reset for each subnetwork, so when nothing matches
                        ' it keeps the level from the last match, or zero before any match.
                        If LineC = "" Then LineB = .NodeSubNetwork(iData2)

                        ' Refills .HeatFlowData for this subnetwork; every loop below reads that
                        ' table as it stands after this call.
                        .SetHeatFlowData(LineB, "", LineC, DataStartCol, "Type then Heat", 0, True)

                        XLSheet = XLBook.Worksheets.Add()
                        ' The sheet name is the session's SheetName joined to the subnetwork name
                        ' with an underscore.
                        XLSheet.Name = SheetName & "_" & .NodeSubNetwork(iData2)

                        Base = New FSO2
                        ' Picks a scratch file name that does not yet exist: first without a
                        ' number, then with _1, _2 and so on inserted until FileExists returns
                        ' False.
                        OutFileName = TARPScratchDirectory & "\temp_data" & Base.GetBaseName(LogFile) & ".csv_TARP"
                        j = 0
                        While Base.FileExists(OutFileName) = True
                            j = j + 1
                            OutFileName = TARPScratchDirectory & "\temp_data_" & j.ToString & Base.GetBaseName(LogFile) & ".csv_TARP"
                        End While
                        outputfile = New StreamWriterPlus(OutFileName)
                        ' k counts lines written to the first table and so also its height in
                        ' rows; i counts the fields written for row 1 of HeatFlowData and becomes
                        ' the table width used by every border range and the final column loop.
                        k = 0 : i = 0
                        For round = 0 To .HeatFlowData.GetUpperBound(0)
                            LineA = ""
                            For currentTithonian = 3 To .HeatFlowData.GetUpperBound(1)
                                ' Columns 3 and 4 are written on every row of every table. They
                                ' form the two leading columns that later get a thick right edge.
                                If currentTithonian < 5 Then
                                    LineA = LineA & "|" & .HeatFlowData(round, currentTithonian)
                                    If round = 1 Then i = i + 1
                                Else
                                    ' The third column of each group of three from column 5
                                    ' onward, that is 7, 10, 13…
                                    If (currentTithonian - 2) Mod 3 = 2 Then
                                        LineA = LineA & "|" & .HeatFlowData(round, currentTithonian)
                                        If round = 1 Then i = i + 1
                                    End If
                                End If
                            Next currentTithonian
                            If LineA <> "" Then
                                ' Each field is prefixed with "|", and Substring(1) on the next
                                ' line removes the first prefix. When the first field starts with
                                ' "-", one more character is dropped, so "|-12|a" is written as
                                ' "12|a".
                                If LineA.Substring(0, 2) = "|-" Then
                                    LineA = LineA.Substring(1)
                                End If
                                outputfile.WriteLine(LineA.Substring(1))
                                k = k + 1

                            End If
                        Next round
                        outputfile.Close()

                        Dim Worksheet_Query As ExcelApp.QueryTable

                        ' Imports the scratch file at A1 as a text query. The first written line
                        ' is treated as field names, and the data is split only on "|", with
                        ' double quotes as the text qualifier.
                        Worksheet_Query = XLSheet.QueryTables.Add("TEXT;" & OutFileName, XLSheet.Cells(1, 1))
                        With Worksheet_Query
                            .Name = "Data1"
                            .FieldNames = True
                            .RowNumbers = False
                            .FillAdjacentFormulas = False
                            .PreserveFormatting = True
                            .RefreshOnFileOpen = False
                            .RefreshStyle = ExcelApp.XlCellInsertionMode.xlOverwriteCells
                            .SavePassword = False
                            .SaveData = True
                            .AdjustColumnWidth = False
                            .RefreshPeriod = 0
                            .TextFilePromptOnRefresh = False
                            .TextFilePlatform = 2
                            .TextFileStartRow = 1
                            .TextFileParseType = ExcelApp.XlTextParsingType.xlDelimited
                            .TextFileTextQualifier = ExcelApp.XlTextQualifier.xlTextQualifierDoubleQuote
                            .TextFileConsecutiveDelimiter = False
                            .TextFileTabDelimiter = False
                            .TextFileSemicolonDelimiter = False
                            .TextFileCommaDelimiter = False
                            .TextFileSpaceDelimiter = False
                            .TextFileOtherDelimiter = "|"
                            ' Refreshing in the foreground ensures the data is on the sheet before
                            ' the query table is deleted and the file is rewritten.
                            .Refresh(BackgroundQuery:=False)
                        End With

                        ' Deleting the query table leaves its imported cells in place. Because it
                        ' is removed, the next query table added is again index 1, which the later
                        ' Delete calls rely on.
                        XLSheet.QueryTables(1).Delete()

                        ' Reuses the same scratch file name for the second table; this happens
                        ' only after the first import has finished.
                        outputfile = New StreamWriterPlus(OutFileName)
                        iData1 = 0
                        For round = 0 To .HeatFlowData.GetUpperBound(0)
                            LineB = ""
                            ' The second table keeps HeatFlowData rows 0 and 1 and rows after 5,
                            ' skipping rows 2 to 5; iData1 counts its lines.
                            If round <= 1 Or round > 5 Then
                                For currentTithonian = 3 To .HeatFlowData.GetUpperBound(1)
                                    If currentTithonian < 5 Then
                                        LineB = LineB & "|" & .HeatFlowData(round, currentTithonian)
                                    Else
                                        ' The first column of each group of three from column 5
                                        ' onward: 5, 8, 11…
                                        If (currentTithonian - 2) Mod 3 = 0 Then
                                            LineB = LineB & "|" & .HeatFlowData(round, currentTithonian)
                                        End If
                                    End If
                                Next currentTithonian
                                If LineB <> "" Then
                                    If LineB.Substring(0, 2) = "|-" Then
                                        LineB = LineB.Substring(1)
                                    End If
                                    outputfile.WriteLine(LineB.Substring(1))
                                    iData1 = iData1 + 1
                                End If
                            End If
                        Next round
                        outputfile.Close()

                        Dim _Query As ExcelApp.QueryTable

                        ' Placed at row k + 2, which leaves one empty row under the first table's
                        ' k rows.
                        _Query = XLSheet.QueryTables.Add("TEXT;" & OutFileName, XLSheet.Cells(k + 2, 1))
                        With _Query
                            .Name = "Data1"
                            .FieldNames = True
                            .RowNumbers = False
                            .FillAdjacentFormulas = False
                            .PreserveFormatting = True
                            .RefreshOnFileOpen = False
                            .RefreshStyle = ExcelApp.XlCellInsertionMode.xlOverwriteCells
                            .SavePassword = False
                            .SaveData = True
                            .AdjustColumnWidth = False
                            .RefreshPeriod = 0
                            .TextFilePromptOnRefresh = False
                            .TextFilePlatform = 2
                            .TextFileStartRow = 1
                            .TextFileParseType = ExcelApp.XlTextParsingType.xlDelimited
                            .TextFileTextQualifier = ExcelApp.XlTextQualifier.xlTextQualifierDoubleQuote
                            .TextFileConsecutiveDelimiter = False
                            .TextFileTabDelimiter = False
                            .TextFileSemicolonDelimiter = False
                            .TextFileCommaDelimiter = False
                            .TextFileSpaceDelimiter = False
                            .TextFileOtherDelimiter = "|"
                            .Refresh(BackgroundQuery:=False)
                        End With

                        XLSheet.QueryTables(1).Delete()

                        outputfile = New StreamWriterPlus(OutFileName)
                        iData3 = 0
                        For round = 0 To .HeatFlowData.GetUpperBound(0)
                            LineB = ""
                            ' The third table keeps only row 0 and rows after 5, so unlike the
                            ' second table it also drops row 1; iData3 counts its lines.
                            If round <= 0 Or round > 5 Then
                                For currentTithonian = 3 To .HeatFlowData.GetUpperBound(1)
                                    If currentTithonian < 5 Then
                                        LineB = LineB & "|" & .HeatFlowData(round, currentTithonian)
                                    Else
                                        ' The second column of each group of three from column 5
                                        ' onward: 6, 9, 12…
                                        If (currentTithonian - 2) Mod 3 = 1 Then
                                            LineB = LineB & "|" & .HeatFlowData(round, currentTithonian)
                                        End If
                                    End If
                                Next currentTithonian
                                If LineB <> "" Then
                                    If LineB.Substring(0, 2) = "|-" Then
                                        LineB = LineB.Substring(1)
                                    End If
                                    outputfile.WriteLine(LineB.Substring(1))
                                    iData3 = iData3 + 1
                                End If
                            End If
                        Next round
                        outputfile.Close()

                        Dim Query_Worksheet As ExcelApp.QueryTable

                        ' Starts at row k + 3 + iData1, leaving one empty row under the second
                        ' table, which ends at row k + 1 + iData1.
                        Query_Worksheet = XLSheet.QueryTables.Add("TEXT;" & OutFileName, XLSheet.Cells(k + 2 + iData1 + 1, 1))
                        With Query_Worksheet
                            .Name = "Data1"
                            .FieldNames = True
                            .RowNumbers = False
                            .FillAdjacentFormulas = False
                            .PreserveFormatting = True
                            .RefreshOnFileOpen = False
                            .RefreshStyle = ExcelApp.XlCellInsertionMode.xlOverwriteCells
                            .SavePassword = False
                            .SaveData = True
                            .AdjustColumnWidth = False
                            .RefreshPeriod = 0
                            .TextFilePromptOnRefresh = False
                            .TextFilePlatform = 2
                            .TextFileStartRow = 1
                            .TextFileParseType = ExcelApp.XlTextParsingType.xlDelimited
                            .TextFileTextQualifier = ExcelApp.XlTextQualifier.xlTextQualifierDoubleQuote
                            .TextFileConsecutiveDelimiter = False
                            .TextFileTabDelimiter = False
                            .TextFileSemicolonDelimiter = False
                            .TextFileCommaDelimiter = False
                            .TextFileSpaceDelimiter = False
                            .TextFileOtherDelimiter = "|"
                            .Refresh(BackgroundQuery:=False)
                        End With

                        XLSheet.QueryTables(1).Delete()

                        ' Draws a thick outline and thin inner lines around the whole first table,
                        ' rows 1 to k and columns 1 to i.
                        With XLSheet.Range(XLSheet.Cells(1, 1).address & ":" & XLSheet.Cells(k, i).address)
                            .Borders(ExcelApp.XlBordersIndex.xlEdgeBottom).Weight = ExcelApp.XlBorderWeight.xlThick
                            .Borders(ExcelApp.XlBordersIndex.xlEdgeTop).Weight = ExcelApp.XlBorderWeight.xlThick
                            .Borders(ExcelApp.XlBordersIndex.xlEdgeLeft).Weight = ExcelApp.XlBorderWeight.xlThick
                            .Borders(ExcelApp.XlBordersIndex.xlEdgeRight).Weight = ExcelApp.XlBorderWeight.xlThick
                            .Borders(ExcelApp.XlBordersIndex.xlInsideHorizontal).Weight = ExcelApp.XlBorderWeight.xlThin
                            .Borders(ExcelApp.XlBordersIndex.xlInsideVertical).Weight = ExcelApp.XlBorderWeight.xlThin
                        End With

                        With XLSheet.Range(XLSheet.Cells(1, 1).address & ":" & XLSheet.Cells(1, i).address)
                            .Borders(ExcelApp.XlBordersIndex.xlEdgeBottom).Weight = ExcelApp.XlBorderWeight.xlThick
                            .Borders(ExcelApp.XlBordersIndex.xlEdgeTop).Weight = ExcelApp.XlBorderWeight.xlThick
                            .Borders(ExcelApp.XlBordersIndex.xlEdgeLeft).Weight = ExcelApp.XlBorderWeight.xlThick
                            .Borders(ExcelApp.XlBordersIndex.xlEdgeRight).Weight = ExcelApp.XlBorderWeight.xlThick
                            .Borders(ExcelApp.XlBordersIndex.xlInsideHorizontal).Weight = ExcelApp.XlBorderWeight.xlThin
                            .Borders(ExcelApp.XlBordersIndex.xlInsideVertical).Weight = ExcelApp.XlBorderWeight.xlThin
                        End With

                        ' Row 7 of the first table holds HeatFlowData row 6 when every row
                        ' produced a line. That is the first row after the rows 2 to 5 that the
                        ' later tables skip, and it gets a thick box.
                        With XLSheet.Range(XLSheet.Cells(7, 1).address & ":" & XLSheet.Cells(7, i).address)
                            .Borders(ExcelApp.XlBordersIndex.xlEdgeBottom).Weight = ExcelApp.XlBorderWeight.xlThick
                            .Borders(ExcelApp.XlBordersIndex.xlEdgeTop).Weight = ExcelApp.XlBorderWeight.xlThick
                            .Borders(ExcelApp.XlBordersIndex.xlEdgeLeft).Weight = ExcelApp.XlBorderWeight.xlThick
                            .Borders(ExcelApp.XlBordersIndex.xlEdgeRight).Weight = ExcelApp.XlBorderWeight.xlThick
                        End With

                        ' A thick line on the right of the first two columns separates
                        ' HeatFlowData columns 3 and 4 from the per-group columns; the second and
                        ' third tables repeat this on their own rows.
                        With XLSheet.Range(XLSheet.Cells(1, 1).address & ":" & XLSheet.Cells(k, 2).address)
                            .Borders(ExcelApp.XlBordersIndex.xlEdgeRight).Weight = ExcelApp.XlBorderWeight.xlThick
                        End With

                        ' The second table's ranges reuse i as their width. This matches its own
                        ' field count only when each group of three is complete.
                        With XLSheet.Range(XLSheet.Cells(k + 2, 1).address & ":" & XLSheet.Cells(k + 1 + iData1, i).address)
                            .Borders(ExcelApp.XlBordersIndex.xlEdgeBottom).Weight = ExcelApp.XlBorderWeight.xlThick
                            .Borders(ExcelApp.XlBordersIndex.xlEdgeTop).Weight = ExcelApp.XlBorderWeight.xlThick
                            .Borders(ExcelApp.XlBordersIndex.xlEdgeLeft).Weight = ExcelApp.XlBorderWeight.xlThick
                            .Borders(ExcelApp.XlBordersIndex.xlEdgeRight).Weight = ExcelApp.XlBorderWeight.xlThick
                            .Borders(ExcelApp.XlBordersIndex.xlInsideHorizontal).Weight = ExcelApp.XlBorderWeight.xlThin
                            .Borders(ExcelApp.XlBordersIndex.xlInsideVertical).Weight = ExcelApp.XlBorderWeight.xlThin
                        End With

                        With XLSheet.Range(XLSheet.Cells(k + 2, 1).address & ":" & XLSheet.Cells(k + 2, i).address)
                            .Borders(ExcelApp.XlBordersIndex.xlEdgeBottom).Weight = ExcelApp.XlBorderWeight.xlThick
                            .Borders(ExcelApp.XlBordersIndex.xlEdgeTop).Weight = ExcelApp.XlBorderWeight.xlThick
                            .Borders(ExcelApp.XlBordersIndex.xlEdgeLeft).Weight = ExcelApp.XlBorderWeight.xlThick
                            .Borders(ExcelApp.XlBordersIndex.xlEdgeRight).Weight = ExcelApp.XlBorderWeight.xlThick
                        End With

                        With XLSheet.Range(XLSheet.Cells(k + 2, 1).address & ":" & XLSheet.Cells(k + 1 + iData1, 2).address)
                            .Borders(ExcelApp.XlBordersIndex.xlEdgeRight).Weight = ExcelApp.XlBorderWeight.xlThick
                        End With

                        ' The third table spans rows k + 3 + iData1 through k + 2 + iData1 +
                        ' iData3; with the earlier example that is rows 17 to 20.
                        With XLSheet.Range(XLSheet.Cells(k + 3 + iData1, 1).address & ":" & XLSheet.Cells(k + 2 + iData1 + iData3, i).address)
                            .Borders(ExcelApp.XlBordersIndex.xlEdgeBottom).Weight = ExcelApp.XlBorderWeight.xlThick
                            .Borders(ExcelApp.XlBordersIndex.xlEdgeTop).Weight = ExcelApp.XlBorderWeight.xlThick
                            .Borders(ExcelApp.XlBordersIndex.xlEdgeLeft).Weight = ExcelApp.XlBorderWeight.xlThick
                            .Borders(ExcelApp.XlBordersIndex.xlEdgeRight).Weight = ExcelApp.XlBorderWeight.xlThick
                            .Borders(ExcelApp.XlBordersIndex.xlInsideHorizontal).Weight = ExcelApp.XlBorderWeight.xlThin
                            .Borders(ExcelApp.XlBordersIndex.xlInsideVertical).Weight = ExcelApp.XlBorderWeight.xlThin
                        End With

                        ' The third table's header row gets thick top and bottom lines only, not
                        ' the full box used for the other headers.
                        With XLSheet.Range(XLSheet.Cells(k + 3 + iData1, 1).address & ":" & XLSheet.Cells(k + 3 + iData1, i).address)
                            .Borders(ExcelApp.XlBordersIndex.xlEdgeBottom).Weight = ExcelApp.XlBorderWeight.xlThick
                            .Borders(ExcelApp.XlBordersIndex.xlEdgeTop).Weight = ExcelApp.XlBorderWeight.xlThick
                        End With

                        With XLSheet.Range(XLSheet.Cells(k + 3 + iData1, 1).address & ":" & XLSheet.Cells(k + 2 + iData1 + iData3, 2).address)
                            .Borders(ExcelApp.XlBordersIndex.xlEdgeRight).Weight = ExcelApp.XlBorderWeight.xlThick
                        End With


                        ' Reuses iData1 as the column counter, so this loop must stay after every
                        ' border range that reads iData1 as the second table's height; it centres
                        ' and autofits columns 1 to i.
                        For iData1 = 1 To i
                            XLSheet.Columns(iData1).Horizontalalignment = ExcelApp.XlHAlign.xlHAlignCenter : XLSheet.Columns(iData1).Entirecolumn.autofit()
                        Next iData1

                    Next iData2

                End With
            End Sub

        End Class

    End Class

    ''' <summary>
    ''' Holds four independent on/off options for building a workbook; the shown code gives them no
    ''' default beyond False and reads none of them.
    ''' </summary>
    Public Class tarpWorkBookProperty

        Public IncludeDescription As Boolean
        Public HeatMap As Boolean
        Public CompareHeatMap As Boolean
        Public UpdateExistingWorkbook As Boolean

    End Class

    ''' <summary>
    ''' Holds the paths of input, limit, unit conversion, weighting, description and group link
    ''' files, together with arrays of values and node names that have no defaults here. Fields not
    ''' set in the constructor start as Nothing, or zero for NoNodes.
    ''' </summary>
    Public Class tarpAdditionalFiles
        Public ExcelOutputFile As String
        Public InputFileA As String
        Public InputFileFormatA As String
        Public InputFileB As String
        Public InputFileFormatB As String
        Public LimitFile As String
        Public UnitConversionFile As String
        Public WeightingFile As String
        Public WeightingValues As Single()
        Public WeightingNodes As String()
        Public WeightingFileSinks As String
        Public WeightingValuesSinks As Single()
        Public WeightingNodesSinks As String()
        Public DescriptionFile As String
        Public DescriptionValues As String()
        Public DescriptionNodes As String()
        Public GroupLinkFile As String
        Public NoNodes As Integer


        ''' <summary>
        ''' Sets defaults for the output path, the two input files and the limit file, points the
        ''' unit conversion file at HomePath, and checks that this file is there.
        ''' </summary>
        Public Sub New()
            Dim FSO As New FSO2

            If TARPDebug Then MsgBox("Creating TARP Additional Files")

            ' A fixed default path that later code can overwrite; InputFileA, InputFileB and
            ' LimitFile start empty rather than Nothing.
            ExcelOutputFile = "C:\temp.xls"
            InputFileA = ""
            InputFileB = ""
            LimitFile = ""

            UnitConversionFile = HomePath & "\Unit_Conversion.csv"
            ' A missing Unit_Conversion.csv only raises a message box. Construction still
            ' completes with the path set, so later readers of UnitConversionFile cannot assume
            ' the file exists.
            If FSO.FileExists(UnitConversionFile) = False Then MsgBox("Please ensure than Unit_Conversion.csv exists in:" & vbCrLf & HomePath)

            ' Starts the node count at zero; nothing else in the constructor changes it, and
            ' TARPDebug only adds message boxes before and after these steps.
            NoNodes = 0

            If TARPDebug Then MsgBox("TARP Additional Files Created")

        End Sub
    End Class

End Class
