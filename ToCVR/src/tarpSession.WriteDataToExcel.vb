' Writes one TARP data set into an Excel workbook by exporting it to comma-separated scratch files
' and then pulling each file onto a worksheet through a temporary text query table. The row limit
' chosen from the Excel version decides how many sheets the nodes are spread over. The first sheet
' is reused by case-insensitive name or added, and any later sheets get a numeric suffix. After
' each import the method can label the header cells and delete the scratch file. Once all sheets
' are filled, it attaches a hidden provenance comment to the last sheet and freezes panes at the
' data corner.
Imports Microsoft.Office.Interop.Excel
Imports Excel = Microsoft.Office.Interop.Excel
Imports System.Runtime.InteropServices

Partial Public Class tarpSession
    Inherits Control

    Partial Public Class tarpDataSetCollection
        Inherits CollectionBase


        Partial Public Class tarpDataSet


            ''' <summary>
            ''' RowOffset and ColumnOffset shift where the data block lands. When TransposeOutput is
            ''' set, the two swap axes: ColumnOffset moves the block down and RowOffset moves it
            ''' right. Status is dereferenced whenever FormOutput is True, so a status bar with at
            ''' least three panels must be passed in that case.
            ''' </summary>
            Public Sub WriteDataToExcel(ByRef xlbook As Microsoft.Office.Interop.Excel.Workbook, Optional ByRef RowOffset As Integer = 0, Optional ByRef ColumnOffset As Integer = 0, Optional ByRef RemoveIntermediateFiles As Boolean = True, Optional ByRef IncludeColumnNumberHeaders As Boolean = False, Optional ByVal FormOutput As Boolean = False, Optional ByVal Status As System.Windows.Forms.StatusBar = Nothing, Optional ByVal Progress As System.Windows.Forms.ProgressBar = Nothing)

                Dim DataRowOffset As Integer
                Dim DataColumnOffset As Integer
                Dim Col As Integer
                ' Serves two purposes: it is the loop index of the sheet-name search, and it is
                ' then reused as the zero-based upper bound of the sheet-writing loop.
                Dim NoSheets As Integer
                Dim NewSheet As Integer
                Dim ThisWorksheet As String
                Dim CurrentLogEntry As String
                Dim Debugging As String
                Dim xlsheet As Excel.Worksheet
                Dim SheetFound As Boolean

                ' File-system helper that builds scratch file names from the log file's base name
                ' and reads the source file's name, folder, date and size for the provenance
                ' comment.
                Dim FSO2 As New Common.FSO2

                'WriteDataToExcel Function -- updated 3/31/2005
                '========================================================
                'This routine will attempt to write the TARP data to the
                'sheet names with ExcelSheetName where this is an array
                'containing the sheet names for the NoSheets number of data
                'sheets.  This allows writing of the data large enough to
                'exceed the max number of Excel subsheets.
                'The routine will write as many rows as it can given the
                'NumberOfOutputNodes array and internally calculate the row
                'offset for each sheet.
                'The column offset can be set in the ColumnOffset argument (starts
                'at 1) and TARP data will be output starting at this column.  The
                'output of the TARP data will be in the WorkSheets specified by TARPDataSheetName
                'The row offset can be set in the RowOffset argument (starts at 1) and TARP
                'data will be output starting at this row.  The TARP data will start at 2 + row offset
                'and has a header.
                'This ColumnOffset must be matched in all other WriteDataToExcel routines
                '========================================================
                'Example:
                '
                'Variables      Values      Excel Cells
                '
                'NoOutputNodes  5           NoOutputNodes   X    NoOutputTimeSteps   Y
                'NoOutputTimeSteps  10          NodeNumber(1)   A1    Temp(1,1)      B1  Temp(1,2)    C1 ... Temp(1,10)   K1
                'Node X Time    5X10 
                '
                'NodeNumber(X)  12 NodeNumber(2)   A2    Temp(2,1)      B2  Temp(2,2)    C2 ... Temp(2,10)   K2
                'NodeNumber(X)  18              A3    Temp(3,1)      B3  Temp(3,2)    C3 ... Temp(3,10)   K3
                'NodeNumber(X)  19              A4    Temp(4,1)      B4  Temp(4,2)    C4 ... Temp(4,10)   K4
                'NodeNumber(X)  22              A5    Temp(5,1)      B5  Temp(5,2)    C5 ... Temp(5,10)   K5
                '
                'Temp(X,Y)
                'ColumnOffset = 7               RowOffset = 2
                'Transposed Form
                'Variables      Values      Excel Cells
                'NoOutputNodes  5           NoOutputNodes    F11   NoOutputTimeSteps    G11
                'NoOutputTimeSteps  10          NodeNumber(1)    G12   NodeNumber(2)   H12  NodeNumber(3)
                'Node X Time    5X10 
                '
                'NodeNumber(X)  12          1            G13    12            H13              18   ...
                'NodeNumber(X)  18          2            G14    18            H14              19   ...
                'NodeNumber(X)  19          :            ...    ...           ...               :  
                'NodeNumber(X)  22          10           G22    ...           N22              ...  
                'Temp(X,Y)


                '===========================================
                'WriteDataToExcel
                Debugging = Format(Now, "hh:mm:ss") & ": Writing Data to Excel"
                ' With DebugDataset on, each stage shows its timestamped label in a modal message
                ' box. Each of these boxes blocks the export until it is dismissed.
                If DebugDataset Then
                    MsgBox(Debugging)
                End If

                If FormOutput Then
                    ' Only panels 0 and 2 are touched. Panel 0 names the current stage, and panel
                    ' 2 is blanked.
                    Status.Panels(0).Text = "Writing " & SheetName & " Temp File"
                    Status.Panels(2).Text = "" 'Progress / Time Remaining
                End If

                Debugging = Format(Now, "hh:mm:ss") & ": Calling WriteDataToCSVFile"
                If DebugDataset Then
                    MsgBox(Debugging)
                End If
                Dim NumberOfRows As Integer
                ' The major version string is parsed as a number, and the grid limits passed to
                ' the CSV writer follow from it. Version 12 and later get 16384 columns and 131072
                ' rows; older versions get 256 columns and 65536 rows. NumberOfRows also drives
                ' the sheet count below.
                If CSng(xlbook.Application.Version.ToString.Trim) >= 12 Then
                    NumberOfRows = 131072
                    'needs to be column oriented
                    WriteDataToCSVFile(ToCVR.TARPScratchDirectory & "\" & SheetName & FSO2.GetBaseName(ToCVR.LogFile) & ".csv_TARP", False, True, 16384, NumberOfRows)
                Else
                    ' NumberOfRows is recorded separately here so the sheet-count calculation uses
                    ' the same limit as the export.
                    NumberOfRows = 65536
                    WriteDataToCSVFile(ToCVR.TARPScratchDirectory & "\" & SheetName & FSO2.GetBaseName(ToCVR.LogFile) & ".csv_TARP", False, True, 256, 65536)
                End If

                Debugging = Format(Now, "hh:mm:ss") & ": Adding Worksheet to Excel Book"
                If DebugDataset Then
                    MsgBox(Debugging)
                End If
                ' A sheet whose name matches SheetName, ignoring case, is reused so the data can
                ' be rewritten in place. Worksheets are indexed from 1.
                SheetFound = False
                For NoSheets = 1 To xlbook.Worksheets.Count
                    If UCase(xlbook.Worksheets(NoSheets).Name) = SheetName.ToUpper Then
                        SheetFound = True
                        xlsheet = CType(xlbook.Worksheets(NoSheets), Excel.Worksheet)
                        Exit For
                    End If
                Next
                ' With no match, a new sheet is added and given exactly SheetName. Any later
                ' overflow sheets take this name plus a number.
                If Not SheetFound Then
                    xlsheet = CType(xlbook.Worksheets.Add(), Excel.Worksheet)
                    xlsheet.Name = SheetName
                End If

                ' This check comes after the CSV export and the sheet lookup. With no nodes, the
                ' found or added sheet stays in the book, and the method returns before any
                ' import, comment or pane freezing.
                If NoOutputNodes = 0 Then
                    MsgBox("No Output Nodes found for DataSet " & SheetName _
                            & vbCrLf & vbCrLf & "Attempting to continue, but errors may occur" _
                            & vbCrLf & "if this is referenced by other objects...")
                    Exit Sub
                End If


                'Calculate NoSheets here
                NoSheets = Int(NoOutputNodes / NumberOfRows) + IIf((NoOutputNodes Mod NumberOfRows) = 0, -1, 0)
                ' NoSheets is floor(nodes / limit), minus one when the division is exact. For
                ' example, with a limit of 65536: 100 nodes give 0 (one sheet), 65536 nodes give 1
                ' − 1 = 0 (one sheet), and 65537 nodes give 1 (sheets 0 and 1).
                For NewSheet = 0 To NoSheets
                    ' Sheet 0 is the one found or added above. Each later pass adds a sheet named
                    ' SheetName followed by its 1-based number, such as "…2" for the second.
                    If Not (NewSheet = 0) Then
                        Debugging = Format(Now, "hh:mm:ss") & ": Adding Additional Worksheets to Excel Book"
                        If DebugDataset Then
                            MsgBox(Debugging)
                        End If
                        xlsheet = CType(xlbook.Worksheets.Add(), Excel.Worksheet)
                        xlsheet.Name = SheetName & (NewSheet + 1).ToString
                    End If
                    ' Reset on every pass. When headers are wanted, the data starts one row lower,
                    ' or one column further right when transposed, which leaves RowOffset + 1 free
                    ' for the number labels.
                    DataRowOffset = 1 + IIf(IncludeColumnNumberHeaders, 1, 0)
                    DataColumnOffset = 1

                    If FormOutput Then
                        Status.Panels(0).Text = "Importing " & SheetName & " into Excel"
                        Status.Panels(2).Text = "" 'Progress / Time Remaining
                    End If

                    Debugging = Format(Now, "hh:mm:ss") & ": Importing Data to Excel"
                    If DebugDataset Then
                        MsgBox(Debugging)
                    End If
                    ' The TEXT connection reads SheetName, then the sheet number for the second
                    ' sheet onward, then the log file's base name, with a .csv_TARP extension. The
                    ' destination cell swaps row and column roles when TransposeOutput is set.
                    ' With headers and zero offsets, the block starts at A2, or at B1 when
                    ' transposed.
                    With xlsheet.QueryTables.Add("TEXT;" & ToCVR.TARPScratchDirectory & "\" & SheetName & IIf(NewSheet = 0, "", (NewSheet + 1).ToString) & FSO2.GetBaseName(ToCVR.LogFile) & ".csv_TARP",
                                xlsheet.Cells(IIf(TransposeOutput, ColumnOffset + DataColumnOffset, RowOffset + DataRowOffset), _
                                IIf(TransposeOutput, RowOffset + DataRowOffset, ColumnOffset + DataColumnOffset)))
                        .Name = "Data1"
                        ' The first line of the file comes in as a header line, which the
                        ' labelling loop below reads back.
                        .FieldNames = True
                        .RowNumbers = False
                        .FillAdjacentFormulas = False
                        .PreserveFormatting = True
                        .RefreshOnFileOpen = False
                        ' Overwrites whatever occupies the target cells instead of shifting them.
                        ' This lets a reused sheet be refilled in place.
                        .RefreshStyle = Excel.XlCellInsertionMode.xlOverwriteCells
                        .SavePassword = False
                        ' SaveData keeps the imported values on the sheet. This matters because
                        ' the query table is deleted straight after the refresh.
                        .SaveData = True
                        .AdjustColumnWidth = False
                        .RefreshPeriod = 0
                        .TextFilePromptOnRefresh = False
                        .TextFilePlatform = 2
                        .TextFileStartRow = 1
                        ' Fields are split on commas only. Double quotes group a field, and
                        ' consecutive commas are not merged, so empty fields keep their column.
                        .TextFileParseType = Excel.XlTextParsingType.xlDelimited
                        'Changed 7/19/2005 -- CoEqual 1.2 text import error due to apostrophe
                        .TextFileTextQualifier = Excel.XlTextQualifier.xlTextQualifierDoubleQuote
                        .TextFileConsecutiveDelimiter = False
                        .TextFileTabDelimiter = False
                        .TextFileSemicolonDelimiter = False
                        .TextFileCommaDelimiter = True
                        .TextFileSpaceDelimiter = False
                        ' The refresh runs synchronously, so the data is already on the sheet
                        ' before the query table is deleted and the scratch file is removed. A
                        ' background refresh would race both steps.
                        .Refresh(BackgroundQuery:=False)
                    End With

                    'Delete temporary querytable here
                    xlsheet.QueryTables(1).Delete()

                    ' Convert column numbers to nodes on script import
                    If IncludeColumnNumberHeaders Then
                        ' One label is written per output time step. Each label's number is the
                        ' sheet column (or row, when transposed) it sits in, not the time-step
                        ' index. With 10 steps and ColumnOffset 0, cells B through K are labelled
                        ' "(2)" to "(11)".
                        For Col = 1 To NoOutputTimeSteps
                            If TransposeOutput Then
                                ' Transposed, the header line sits in column RowOffset + 2 and the
                                ' labels go to column RowOffset + 1 of the same rows.
                                xlsheet.Cells(Col + 1 + ColumnOffset, RowOffset + 1).Value2 = "(" & (Col + 1 + ColumnOffset) & ") " & xlsheet.Cells(Col + 1 + ColumnOffset, RowOffset + 2).text
                            Else
                                ' Row RowOffset + 2 holds the imported header line, since FieldNames
                                ' is on and the import starts on that row when headers are
                                ' requested. With RowOffset 0, ColumnOffset 0 and Col 1, B1 becomes
                                ' "(2) " followed by the text of B2.
                                xlsheet.Cells(RowOffset + 1, Col + 1 + ColumnOffset).Value2 = "(" & (Col + 1 + ColumnOffset) & ") " & xlsheet.Cells(RowOffset + 2, Col + 1 + ColumnOffset).text
                            End If
                        Next
                    End If
                    ' The deleted name is built the same way as the imported one, so each pass
                    ' removes only the file it just read.
                    If RemoveIntermediateFiles Then
                        Kill(ToCVR.TARPScratchDirectory & "\" & SheetName & IIf(NewSheet = 0, "", (NewSheet + 1).ToString) & FSO2.GetBaseName(ToCVR.LogFile) & ".csv_TARP")
                    End If

                Next
                Debugging = Format(Now, "hh:mm:ss") & ": Adding Traceability Comments"
                If DebugDataset Then
                    MsgBox(Debugging)
                End If

                'Add source file information to Header Row here
                ThisWorksheet = FSO2.GetFile(SourceFile).Path
                If TransposeOutput Then
                    ' After the loop, xlsheet and the offsets refer to the last sheet written. The
                    ' comment therefore goes on the top-left cell of that sheet's imported block,
                    ' the same cell the query table started at.
                    With xlsheet.Cells(ColumnOffset + DataColumnOffset, RowOffset + DataRowOffset)
                        .ClearComments()
                        .AddComment()
                        ' The comment stays hidden until the cell is hovered. Any comment already
                        ' on the cell is cleared first, so repeated runs do not stack entries.
                        .Comment.Visible = False
                        ' The first index of ConversionUnits picks the quantity family; time is
                        ' family 0. The second index is the unit chosen before and after
                        ' conversion.
                        CurrentLogEntry = "File: " & FSO2.GetFileName(SourceFile) & vbLf & _
                        "Path: " & FSO2.GetParentFolderName(SourceFile) & vbLf & _
                        "Date: " & FSO2.GetFile(SourceFile).DateLastModified.ToString & vbLf & _
                        "Size: " & FSO2.GetFile(SourceFile).Size & vbLf & _
                        "Format: " & SourceFormat & vbLf & _
                        "Parameter: " & SourceParameter & vbLf & _
                        "Time Units: " & ConversionUnits(0, ConvertTimeFrom) & " converted to " & ConversionUnits(0, ConvertTimeTo) & vbLf
                        ' Only the parameters T, Q, G and C add unit lines. Any other parameter
                        ' code gets just the common lines.
                        Select Case SourceParameter
                            Case "T"
                                CurrentLogEntry = CurrentLogEntry & "Temperature Units: " & ConversionUnits(1, ConvertParam1From) & " converted to " & ConversionUnits(1, ConvertParam1To) & vbLf
                            Case "Q"
                                CurrentLogEntry = CurrentLogEntry & "Heat Units: " & ConversionUnits(2, ConvertParam1From) & " converted to " & ConversionUnits(2, ConvertParam1To) & vbLf
                                If SourceFormat = "TSS" Then
                                    ' A value of -1 in either per-area setting is written as
                                    ' Unknown rather than used as an index into ConversionUnits.
                                    If ConvertParam2From = -1 Or ConvertParam2To = -1 Then
                                        CurrentLogEntry = CurrentLogEntry & "Per Area Units: Unknown converted to Unknown" & vbLf
                                    Else
                                        CurrentLogEntry = CurrentLogEntry & "Per Area Units: " & ConversionUnits(3, ConvertParam2From) & " converted to " & ConversionUnits(3, ConvertParam2To) & vbLf
                                    End If
                                End If
                            Case "G"
                                CurrentLogEntry = CurrentLogEntry & "Lin. Cond: " & ConversionUnits(4, ConvertParam1From) & " converted to " & ConversionUnits(4, ConvertParam1To) & vbLf
                                ' Radiative conductance shares family 3 with the per-area units,
                                ' read through the second conversion pair.
                                CurrentLogEntry = CurrentLogEntry & "Rad. Cond: " & ConversionUnits(3, ConvertParam2From) & " converted to " & ConversionUnits(3, ConvertParam2To) & vbLf
                            Case "C"
                                CurrentLogEntry = CurrentLogEntry & "Capacitance: " & ConversionUnits(5, ConvertParam1From) & " converted to " & ConversionUnits(5, ConvertParam1To) & vbLf
                        End Select
                        ' Both filter lines can appear together, since each is added
                        ' independently.
                        If FilterOutput Then
                            CurrentLogEntry = CurrentLogEntry & "Node Filtering: " & FilterCriteria.ToUpper & vbLf
                        End If
                        If ReferencedNodesOnly Then
                            CurrentLogEntry = CurrentLogEntry & "Node Filtering: Referenced Nodes Only" & vbLf
                        End If
                        ' Comparing the output step count with the total step count tells whether
                        ' every timestep was kept. This last line has no trailing line feed.
                        If NoOutputTimeSteps = NoTimesteps Then
                            CurrentLogEntry = CurrentLogEntry & "Timestep Filtering: All Timesteps Included"
                        Else
                            CurrentLogEntry = CurrentLogEntry & "Timestep Filtering: Selected Timesteps Included"
                        End If
                        .Comment.text(Text:=CurrentLogEntry)
                        ' A fixed size, in points, that is large enough for the roughly nine lines
                        ' of text built above.
                        .Comment.Shape.Width = 400
                        .Comment.Shape.Height = 105
                    End With
                Else
                    ' Same provenance text as the transposed branch. The only difference is that
                    ' the row and column offsets are not swapped when picking the cell.
                    With xlsheet.Cells(RowOffset + DataRowOffset, ColumnOffset + DataColumnOffset)
                        .ClearComments()
                        .AddComment()
                        .Comment.Visible = False
                        CurrentLogEntry = "File: " & FSO2.GetFileName(SourceFile) & vbLf & _
                        "Path: " & FSO2.GetParentFolderName(SourceFile) & vbLf & _
                        "Date: " & FSO2.GetFile(SourceFile).DateLastModified & vbLf & _
                        "Size: " & FSO2.GetFile(SourceFile).Size & vbLf & _
                        "Format: " & SourceFormat & vbLf & _
                        "Parameter: " & SourceParameter & vbLf & _
                        "Time Units: " & ConversionUnits(0, ConvertTimeFrom) & " converted to " & ConversionUnits(0, ConvertTimeTo) & vbLf
                        Select Case SourceParameter
                            Case "T"
                                CurrentLogEntry = CurrentLogEntry & "Temperature Units: " & ConversionUnits(1, ConvertParam1From) & " converted to " & ConversionUnits(1, ConvertParam1To) & vbLf
                            Case "Q"
                                CurrentLogEntry = CurrentLogEntry & "Heat Units: " & ConversionUnits(2, ConvertParam1From) & " converted to " & ConversionUnits(2, ConvertParam1To) & vbLf
                                If SourceFormat = "TSS" Then
                                    If ConvertParam2From = -1 Or ConvertParam2To = -1 Then
                                        CurrentLogEntry = CurrentLogEntry & "Per Area Units: Unknown converted to Unknown" & vbLf
                                    Else
                                        CurrentLogEntry = CurrentLogEntry & "Per Area Units: " & ConversionUnits(3, ConvertParam2From) & " converted to " & ConversionUnits(3, ConvertParam2To) & vbLf
                                    End If
                                End If
                            Case "G"
                                CurrentLogEntry = CurrentLogEntry & "Lin. Cond: " & ConversionUnits(4, ConvertParam1From) & " converted to " & ConversionUnits(4, ConvertParam1To) & vbLf
                                CurrentLogEntry = CurrentLogEntry & "Rad. Cond: " & ConversionUnits(3, ConvertParam2From) & " converted to " & ConversionUnits(3, ConvertParam2To) & vbLf
                            Case "C"
                                CurrentLogEntry = CurrentLogEntry & "Capacitance: " & ConversionUnits(5, ConvertParam1From) & " converted to " & ConversionUnits(5, ConvertParam1To) & vbLf
                        End Select
                        If FilterOutput Then
                            CurrentLogEntry = CurrentLogEntry & "Node Filtering: " & FilterCriteria.ToUpper & vbLf
                        End If
                        If ReferencedNodesOnly Then
                            CurrentLogEntry = CurrentLogEntry & "Node Filtering: Referenced Nodes Only" & vbLf
                        End If
                        ' All timesteps are reported only when the counts match exactly. Any
                        ' reduction counts as a selection.
                        If NoOutputTimeSteps = NoTimesteps Then
                            CurrentLogEntry = CurrentLogEntry & "Timestep Filtering: All Timesteps Included"
                        Else
                            CurrentLogEntry = CurrentLogEntry & "Timestep Filtering: Selected Timesteps Included"
                        End If
                        .Comment.text(Text:=CurrentLogEntry)
                        .Comment.Shape.Width = 400
                        .Comment.Shape.Height = 105
                    End With
                End If

                Debugging = Format(Now, "hh:mm:ss") & ": Sizing Columns"
                If DebugDataset Then
                    MsgBox(Debugging)
                End If

                ' The selected cell becomes the freeze point, so panes freeze above and to the
                ' left of it. Untransposed with headers and ColumnOffset 0, B3 is selected, which
                ' freezes rows 1–2 and column A.
                If TransposeOutput Then
                    If IncludeColumnNumberHeaders Then
                        xlsheet.Range(xlsheet.Cells(2 + ColumnOffset, 3).address).Select()
                    Else
                        xlsheet.Range(xlsheet.Cells(2 + ColumnOffset, 2).address).Select()
                    End If
                Else
                    ' Only column 4 + ColumnOffset is auto-fitted. This happens in the
                    ' untransposed layout only.
                    xlsheet.Columns(4 + ColumnOffset).EntireColumn.AutoFit()
                    If IncludeColumnNumberHeaders Then
                        xlsheet.Range(xlsheet.Cells(3, 2 + ColumnOffset).address).Select()
                    Else
                        xlsheet.Range(xlsheet.Cells(2, 2 + ColumnOffset).address).Select()
                    End If
                End If
                ' The freeze applies to the first workbook window, at the cell just selected.
                ' Selecting A1 afterwards only moves the cursor home; the frozen panes remain.
                xlbook.Windows(1).FreezePanes = True
                xlsheet.Range("A1").Select()

                ' Drops the method's references to the worksheet and the file helper once output
                ' is finished.
                xlsheet = Nothing
                FSO2 = Nothing
            End Sub

        End Class

    End Class

End Class
