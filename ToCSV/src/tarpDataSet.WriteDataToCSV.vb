' Writes the dataset to a CSV file that a spreadsheet can open, either transposed (one column per
' node and one row per timestep) or standard (one column per timestep and one row per node). Cells
' come from Data, or from MatrixData when Data has a single element. When the source and target
' units differ, a cell is written as a spreadsheet formula such as "=value * factor" built from
' ConversionArray. Node filtering goes through Common.NodeRange, which is loaded with StoreRange
' first and then queried with CheckRange for each node. The standard layout caps the number of
' columns and starts a new numbered file each time the per-file node limit is reached.
Imports System.IO
Partial Public Class tarpDataSet

    'Filtering Options

    'Data Options


    'Data

    Public Enum ValidData
        ''' <summary>
        ''' Numbered from 1, so a zero value matches no member.
        ''' </summary>
        NodesOnly = 1
        TimestepsOnly = 2
        NodesAndTimestepsOnly = 3
        AllData = 4
    End Enum
    ''' <summary>
    ''' Filename is ByRef, so a defaulted name is passed back to the caller. The method also changes
    ''' object state: FilterOutput, NoOutputNodes, NoOutputTimeSteps, OutputTimeStepsBool and the
    ''' filtered cycle indexes.
    ''' </summary>
    Public Sub WriteDataToCSVFile(Optional ByRef Filename As String = "", Optional ByRef UseMatrixData As Boolean = False, Optional ByRef TruncateTimesteps As Boolean = True)
        Dim Fso As New Common.FSO2
        Dim StringLn As String
        Dim i, j, NodeLimit, TimestepLimit As Integer
        Dim txtStep As String = "Defining file to write data"
        Dim NodeSheetNo As Byte

        Dim TimeConversion As String
        Dim DataStream As StreamWriter
        Dim e As Exception
        Dim a As Long
        Dim FSE As Exception


        If Me.DebugDataset Then MsgBox(txtStep)

        ' The default is built from SourceFile's folder and SheetName. For example, SourceFile
        ' "dir\model.out" with SheetName "Temps" gives "dir\Temps.CSV".
        If Filename = "" Then
            MsgBox("Filename " & Filename & " not specified...defaulting to directory for source file.")
            Filename = Fso.GetParentFolderName(SourceFile) & "\" & SheetName & ".CSV"
        End If

        txtStep = "Calling GetCSVData"
        If Me.DebugDataset Then MsgBox(txtStep)

        ' GetCSVData runs only when CSVData is still empty and matrix data was not requested. The
        ' check on the next line then catches the case where the load produced nothing.
        If IsNothing(CSVData) And UseMatrixData = False Then GetCSVData()

        ' Each mode checks its own source, CSVData or MatrixData, and returns before any file is
        ' opened.
        If IsNothing(CSVData) And UseMatrixData = False Then
            MsgBox("No data found to output")
            Exit Sub
        ElseIf IsNothing(MatrixData) And UseMatrixData = True Then
            MsgBox("No data found to output")
            Exit Sub
        End If

        txtStep = "Storing Data Filtering Criteria"
        If Me.DebugDataset Then MsgBox(txtStep)

        Dim NodeRange As New Common.NodeRange
        ' A blank FilterCriteria turns filtering off on the object itself, so later calls also
        ' write unfiltered output.
        If FilterOutput = True Then
            If FilterCriteria.Trim = "" Then
                MsgBox("No Filter Criteria specified for filtered output.  Resetting FilterOutput to False")
                FilterOutput = False
            Else
                NodeRange.StoreRange(FilterCriteria)
            End If
        End If

        txtStep = "Opening TextStream"
        If Me.DebugDataset Then MsgBox(txtStep)
        Try
            ' This Exit Sub sits outside the Try/Finally below, which is sound because no stream
            ' was created.
            DataStream = New StreamWriter(Filename)
        Catch e
            MsgBox("Filename " & Filename & " could not be accessed.  Please make sure it is not in use")
            Exit Sub
        End Try
        txtStep = "TextStream Opened"
        If Me.DebugDataset Then MsgBox(txtStep)
        ' Everything from here to the Finally runs with an open stream, so every exit path,
        ' including the Exit Sub on a failed file split, closes it.
        Try

        If TransposeOutput = True Then
            'Output is Transposed
            txtStep = "Output is to be transposed"
            If Me.DebugDataset Then MsgBox(txtStep)

            'Outputting an Epilogue Frequncy file so data is 
            'Columns First
            'Nodes = 255 (From V to IU)
            'Time = 65532 (4 Rows down to 65536)
            NodeLimit = 255
            ' Each optional summary (Min, Avg, Max, TimeMin, TimeMax, Delta) takes one row from
            ' the timestep allowance. With IncludeMin and IncludeMax set, for example, the limit
            ' becomes 65530.
            TimestepLimit = 65532

            If IncludeMin = True Then TimestepLimit -= 1
            If IncludeAvg = True Then TimestepLimit -= 1
            If IncludeMax = True Then TimestepLimit -= 1
            If IncludeTimeMin = True Then TimestepLimit -= 1
            If IncludeTimeMax = True Then TimestepLimit -= 1
            If IncludeDelta = True Then TimestepLimit -= 1

            ' Only the first character is tested, so any parameter starting with "G" gets the
            ' "Cond#" label. The exact-match branches below compare the whole string.
            If SourceParameter.Substring(0, 1) <> "G" Then
                StringLn = "Node#"
            Else
                StringLn = "Cond#"
            End If

            NoOutputNodes = 0
            ' The upper bound is NoNodes - 1 unless NoNodes exceeds NodeLimit; NoNodes = 10 visits
            ' indexes 0 to 9. The data loop below uses the same bound and filter, so header
            ' columns and data cells stay aligned.
            For i = 0 To IIf(NoNodes > NodeLimit, NodeLimit, NoNodes - 1)
                ' The empty Then branch skips nodes the filter rejects, and ElseIf True handles
                ' every kept node. NoOutputNodes counts only the kept ones.
                If FilterOutput = True AndAlso FilterOutput = True And NodeRange.CheckRange(NodeList(i)) = False Then
                ElseIf True Then
                    StringLn &= "," & NodeList(i)
                    NoOutputNodes += 1
                End If
            Next i


            ' The header row holds the label followed by one column per output node.
            DataStream.WriteLine(StringLn)

            txtStep = "Outputting Data"
            If Me.DebugDataset Then MsgBox(txtStep)
            NoOutputTimeSteps = 0
            ' Only timesteps flagged in OutputTimeStepsBool produce rows, and TimeConversion
            ' starts as the row's first cell, the time value.
            For j = 0 To NoTimesteps - 1
                If OutputTimeStepsBool(j) = True Then
                    ' Non-numeric time labels are copied as they are. A numeric timestep of 3600
                    ' with differing units becomes "=3600 * f", where f is the factor from
                    ' ConversionArray table 0.
                    If ConvertTimeFrom = ConvertTimeTo Or _
                       IsNumeric(TimeSteps(j)) = False Then
                        TimeConversion = TimeSteps(j)
                    Else
                        TimeConversion = "=" & TimeSteps(j) & " * " & ConversionArray(0, ConvertTimeFrom, ConvertTimeTo, 0)
                    End If
                    ' Each kept node appends one cell to the current timestep's row.
                    For i = 0 To IIf(NoNodes > NodeLimit, NodeLimit, NoNodes - 1)
                        If FilterOutput = True AndAlso (FilterOutput = True And NodeRange.CheckRange(NodeList(i)) = False) Then
                        ElseIf True Then
                            ' A formula is written only when a unit conversion is needed and the
                            ' cell is non-empty. Empty cells and same-unit cells fall to the plain
                            ' branch.
                            If (Not ConvertParam1From = ConvertParam1To Or Not ConvertParam2From = ConvertParam2To) And _
                            ((Data.Length = 1 AndAlso MatrixData(i, j) <> "") OrElse Data.Length <> 1 AndAlso Data(i, j).ToString <> "") Then
                                ' A Data array of length one is taken to mean the values are in
                                ' MatrixData.
                                If Data.Length = 1 Then
                                    TimeConversion &= ",=" & MatrixData(i, j)
                                Else
                                    TimeConversion &= ",=" & Data(i, j).ToString
                                End If

                                ' The first ConversionArray index picks a table for each
                                ' parameter. Temperature ("T") also adds the offset held in slot
                                ' 1, giving "=v * f + o".
                                If SourceParameter = "T" Then
                                    TimeConversion &= " * " & ConversionArray(1, ConvertParam1From, ConvertParam1To, 0)
                                    TimeConversion &= " + " & ConversionArray(1, ConvertParam1From, ConvertParam1To, 1)
                                ElseIf SourceParameter = "Q" Then
                                    TimeConversion &= " * " & ConversionArray(2, ConvertParam1From, ConvertParam1To, 0)
                                ElseIf SourceParameter = "Q""" Then
                                    TimeConversion &= " * " & ConversionArray(2, ConvertParam1From, ConvertParam1To, 0)
                                    TimeConversion &= " / " & ConversionArray(3, ConvertParam1From, ConvertParam1To, 0)
                                ElseIf SourceParameter = "C" Then
                                    TimeConversion &= " * " & ConversionArray(6, ConvertParam1From, ConvertParam1To, 0)
                                ElseIf SourceParameter = "G" Then
                                    ' For "G", the node type picks the table and unit pair: "L"
                                    ' uses parameter 1's units and "R" uses parameter 2's. Any
                                    ' other type gets no factor, so the cell is just "=v".
                                    If NodeTypeList(i) = "L" Then
                                        TimeConversion &= " * " & ConversionArray(4, ConvertParam1From, ConvertParam1To, 0)
                                    ElseIf NodeTypeList(i) = "R" Then
                                        TimeConversion &= " * " & ConversionArray(3, ConvertParam2From, ConvertParam2To, 0)
                                    End If
                                End If
                            Else
                                If Data.Length = 1 Then
                                    TimeConversion &= "," & MatrixData(i, j).ToString
                                Else
                                    TimeConversion &= "," & Data(i, j).ToString
                                End If
                            End If
                        End If
                    Next i

                    NoOutputTimeSteps += 1
                    ' The count rises before the check, so the row that brings the count to
                    ' TimestepLimit is not written. At most TimestepLimit - 1 data rows appear.
                    If NoOutputTimeSteps = TimestepLimit Then
                        Exit For
                    Else
                        DataStream.WriteLine(TimeConversion)
                    End If
                End If

            Next j
        Else
            txtStep = "Output is not transposed"
            If Me.DebugDataset Then MsgBox(txtStep)

            'Output is Standard
            'Outputting an Epilogue Frequncy file so data is not transposed
            'Columns First
            '253 Timesteps (From F to IR)
            '65534 Nodes (4 Rows down to 65536)
            TimestepLimit = 253 - 1
            ' With the spare column reserved by "253 - 1" and every summary enabled, the limit
            ' drops to 246 columns.
            NodeLimit = 65534

            If IncludeMin = True Then TimestepLimit -= 1
            If IncludeAvg = True Then TimestepLimit -= 1
            If IncludeMax = True Then TimestepLimit -= 1
            If IncludeTimeMin = True Then TimestepLimit -= 1
            If IncludeTimeMax = True Then TimestepLimit -= 1
            If IncludeDelta = True Then TimestepLimit -= 1

            ' Numbering for the split files starts at 1. The first file keeps the name Filename,
            ' and later ones get 2, 3 and so on.
            NodeSheetNo = 1

            If SourceParameter.Substring(0, 1) <> "G" Then
                StringLn = "Node#"
            Else
                StringLn = "Cond#"
            End If

            NoOutputTimeSteps = 0
            ' The header row is built first. It also trims OutputTimeStepsBool, so the data loop
            ' below sees only the timesteps that fit.
            For j = 0 To NoTimesteps - 1
                If OutputTimeStepsBool(j) = True Then
                    ' The check runs before the count rises, so exactly TimestepLimit timestep
                    ' columns are kept.
                    If NoOutputTimeSteps = TimestepLimit Then

                        MsgBox("More Timesteps were found (" & CStr(NoTimesteps) & ") than can be output (" & CStr(TimestepLimit) & ") for " & SheetName & _
                        vbCr & vbLf & "The data will be truncated in the ouptut" & vbCr & vbLf & vbCr & vbLf & _
                        "Solution Options:" & _
                        vbCr & vbLf & "  1. Transpose the output" & _
                        vbCr & vbLf & "  2. Only output selected Timesteps" & _
                        vbCr & vbLf & "  3. Do not output Min, Avg, Max, etc if only a few more columns are needed")

                        ' The filtered cycle and steady-state indexes are clamped to the last
                        ' column kept, so they stay inside the truncated output.
                        If LastCycleStartFiltered >= TimestepLimit Then LastCycleStartFiltered = TimestepLimit - 1
                        If LastCycleEndFiltered >= TimestepLimit Then LastCycleEndFiltered = TimestepLimit - 1
                        If SSIndexFiltered >= TimestepLimit Then SSIndexFiltered = TimestepLimit - 1

                        ' Clearing the flags from j onward keeps the data rows to the same
                        ' timesteps as the header.
                        For a = j To NoTimesteps - 1
                            OutputTimeStepsBool(a) = False
                        Next a

                        ' Jumping to the label leaves the loop and writes the header that has been
                        ' built so far.
                        GoTo EndTimestepStorage
                    ElseIf ConvertTimeFrom = ConvertTimeTo Or _
                        IsNumeric(TimeSteps(j)) = False Then
                        StringLn &= "," & TimeSteps(j)
                    Else
                        StringLn &= ",=" & TimeSteps(j) & " * " & ConversionArray(0, ConvertTimeFrom, ConvertTimeTo, 0)
                    End If

                    NoOutputTimeSteps += 1
                End If
            Next j
EndTimestepStorage:
            ' StringLn is kept after this point and written again as the header of each split
            ' file.
            DataStream.WriteLine(StringLn)

            txtStep = "Outputting Data"
            If Me.DebugDataset Then MsgBox(txtStep)
            NoOutputNodes = 0
            ' Every node is visited, and the filter decides which ones become rows.
            For i = 0 To NoNodes - 1
                If FilterOutput = True AndAlso (FilterOutput = True And NodeRange.CheckRange(NodeList(i)) = False) Then
                ElseIf True Then
                    NoOutputNodes += 1
                    ' Each row starts with the node's name, followed by one cell per kept
                    ' timestep.
                    TimeConversion = NodeList(i)
                    NoOutputTimeSteps = 0
                    ' This loop uses the same flags as the header loop, so the cells line up with
                    ' the header's timestep columns.
                    For j = 0 To NoTimesteps - 1
                        If OutputTimeStepsBool(j) = True Then
                            ' Empty cells are written as they are, with no conversion formula.
                            If (Not ConvertParam1From = ConvertParam1To Or Not ConvertParam2From = ConvertParam2To) And _
                            ((Data.Length > 1 AndAlso Data(i, j).ToString <> "") OrElse (Data.Length = 1 AndAlso MatrixData(i, j) <> "")) Then
                                If Not Data.Length = 1 Then
                                    TimeConversion &= ",=" & Data(i, j).ToString
                                Else
                                    TimeConversion &= ",=" & MatrixData(i, j)
                                End If

                                If SourceParameter = "T" Then
                                    TimeConversion &= " * " & ConversionArray(1, ConvertParam1From, ConvertParam1To, 0)
                                    TimeConversion &= " + " & ConversionArray(1, ConvertParam1From, ConvertParam1To, 1)
                                ElseIf SourceParameter = "Q" Then
                                    TimeConversion &= " * " & ConversionArray(2, ConvertParam1From, ConvertParam1To, 0)
                                ElseIf SourceParameter = "Q""" Then
                                    TimeConversion &= " * " & ConversionArray(2, ConvertParam1From, ConvertParam1To, 0)
                                    TimeConversion &= " / " & ConversionArray(3, ConvertParam1From, ConvertParam1To, 0)
                                ElseIf SourceParameter = "G" Then
                                    If NodeTypeList(i) = "L" Then
                                        TimeConversion &= " * " & ConversionArray(4, ConvertParam1From, ConvertParam1To, 0)
                                    ElseIf NodeTypeList(i) = "R" Then
                                        TimeConversion &= " * " & ConversionArray(3, ConvertParam2From, ConvertParam2To, 0)
                                    End If
                                ElseIf SourceParameter = "C" Then
                                    TimeConversion &= " * " & ConversionArray(6, ConvertParam1From, ConvertParam1To, 0)
                                End If
                            Else
                                If Data.Length = 1 Then
                                    TimeConversion &= "," & MatrixData(i, j)
                                Else
                                    TimeConversion &= "," & Data(i, j).ToString
                                End If
                            End If

                            NoOutputTimeSteps += 1
                            ' This exit matches the header's cap if a flag was not cleared.
                            If NoOutputTimeSteps = TimestepLimit Then
                                Exit For
                            End If
                        End If
                    Next j
                    ' The row is written before the split check, so the node that reaches the
                    ' limit stays in the current file.
                    DataStream.WriteLine(TimeConversion)

                    ' A new file is started after every NodeLimit output nodes, for example after
                    ' 65534 and again after 131068.
                    If NoOutputNodes Mod NodeLimit = 0 Then
                        txtStep = "Splitting data over multiple sheets"
                        If Me.DebugDataset Then MsgBox(txtStep)

                        DataStream.Close()
                        DataStream = Nothing
                        NodeSheetNo += 1
                        Try
                            ' The new name is the base name with NodeSheetNo appended, so
                            ' "out.CSV" continues in "out2.CSV". The header row is repeated in
                            ' each new file.
                            DataStream = New System.IO.StreamWriter(Fso.GetParentFolderName(Filename) & "\" & Fso.GetBaseName(Filename) & NodeSheetNo & "." & Fso.GetExtensionName(Filename))
                            DataStream.WriteLine(StringLn)
                        Catch FSE
                            MsgBox("Filename " & Fso.GetParentFolderName(Filename) & "\" & Fso.GetBaseName(Filename) & NodeSheetNo & "." & Fso.GetExtensionName(Filename) & _
                                   " could not be accessed.  Please make sure it is not in use")
                            Exit Sub
                        End Try
                    End If
                End If


            Next i

        End If

        Finally
            ' DataStream is Nothing here if a split file failed to open, and the IsNothing check
            ' prevents closing it twice.
            If Not IsNothing(DataStream) Then DataStream.Close()
        End Try

    End Sub

End Class
