' Builds one Excel worksheet in the given workbook for each entry of tarpTables: a Node/Group
' column, an optional description column, one formula column per table parameter, conditional
' formats, borders, merged headers, print settings and type sub-headings. Each table goes through
' one pass. A dynamic-column check sets a three-row header offset, then node rows are written.
' Each parameter column then gets either a dropdown-driven INDIRECT formula or a fixed SUMIF/INDEX
' formula, filled down over the node rows. Step1 carries the current checkpoint text into the log
' and into Errhandler, which reports it and sets ErrorEncountered. When FormOutput is set, the
' loop updates the status bar and progress bar and stops early once IsRunning turns False.
Option Strict Off
Option Explicit On

Imports System.Math
Imports System.IO
Imports System.Xml
Imports Microsoft.Office.Interop
Imports Microsoft.Office.Interop.Excel

Partial Public Class tarpSession
    Inherits System.Windows.Forms.Control

#Region "Functions"

    ''' <summary>
    ''' Writes every table into XLBook. When FormOutput is True, Status and Progress are
    ''' dereferenced, so both must be supplied. LeftColumnCount fixes the source-sheet layout that
    ''' all formulas assume: the node key sits in column LeftColumnCount+1, and the data for
    ''' parameter index p sits in column p+LeftColumnCount+2. The Select blocks below handle only 1
    ''' to 5. ColumnNumberHeadersIncluded only sets HeaderRows.
    ''' </summary>
    Public Sub CreateXLTables(ByRef XLBook As Microsoft.Office.Interop.Excel.Workbook, Optional ByVal ColumnNumberHeadersIncluded As Boolean = False, Optional ByVal FormOutput As Boolean = False, Optional ByVal Status As System.Windows.Forms.StatusBar = Nothing, Optional ByVal Progress As System.Windows.Forms.ProgressBar = Nothing, Optional ByVal LeftColumnCount As Integer = 3)
        ' The FSO2 helper is set up with the session file's parent folder as its single alternate
        ' directory before it is asked whether the limit file exists.
        Dim fso As New Common.FSO2
        ' Every runtime error from here on jumps to Errhandler, except inside the On Error Resume
        ' Next window around the dynamic row-7 formula.
        On Error GoTo Errhandler

        Dim i As Integer

        ' Step1 is reused throughout as both the log line and the last checkpoint that Errhandler
        ' quotes, so each stage overwrites it before doing its work.
        Dim Step1 As String = Format(Now, "hh:mm:ss") & ": Creating Tables"
        LogStream.WriteLine(Step1)
        If tarpPreference.DebugTable Then MsgBox(Step1)
        fso.CheckAlternateDirectories = True
        ' With no session file name, AlternateDirectories keeps whatever the FSO2 instance starts
        ' with.
        If Not SessionFilename = "" Then
            ReDim fso.AlternateDirectories(0)
            fso.AlternateDirectories(0) = fso.GetParentFolderName(SessionFilename)
        End If

        Dim x, y, z As Integer
        Dim IsNonNode, IsDynamic As Boolean

        Dim ParamName As String
        Dim ConditionFormat As String
        Dim StartLine As String
        Dim DynamicColumnFormula As String
        Dim DynamicColumnOffsetFormula As String
        Dim ColumnOffsetFormula As String
        Dim ValidationColumn As String

        Dim SheetList() As String
        Dim ParamList() As String
        Dim SheetListAtom As String
        Dim ParamListAtom As String
        Dim LastUniqueMMA As String
        Dim LimitParams(0) As String

        ' HeaderColAdjust is 1 when descriptions are included: the description then goes in column
        ' A and node names in column B, and every other column shifts right by one.
        ' DynColHeaderOffset is 0 for a plain table and 3 for a table with dynamic columns, which
        ' pushes all fixed rows down three rows.
        Dim HeaderRows, HeaderColAdjust, DynColHeaderOffset, RangeStart As Byte
        If ColumnNumberHeadersIncluded = True Then
            HeaderRows = 1
        Else
            HeaderRows = 0
        End If

        If tarpWorkBookProperties.IncludeDescription = True Then
            HeaderColAdjust = 1
        Else
            HeaderColAdjust = 0
        End If

        ' Builds the comma-separated list source used by the sheet dropdowns. Dataset 0 is always
        ' taken; later datasets are added only when TransposeOutput is False. With datasets A, B
        ' (transposed) and C, the result is "A,C".
        Dim SheetDropdown As String = tarpDataSets(0).SheetName
        For i = 1 To tarpDataSets.Count - 1
            If Not tarpDataSets(i).TransposeOutput Then
                SheetDropdown = SheetDropdown & "," & tarpDataSets(i).SheetName
            End If
        Next i

        Dim XLSheet As Excel.Worksheet

        ' Progress must be non-Nothing whenever FormOutput is True.
        If FormOutput = True Then Progress.Visible = True
        For i = 0 To tarpTables.Count - 1
            Step1 = Format(Now, "hh:mm:ss") & ": Creating Table " & tarpTables(i).SheetName
            LogStream.WriteLine(Step1)
            If tarpPreference.DebugTable Then MsgBox(Step1)
            If FormOutput = True Then
                Status.Panels(0).Text = "Creating Tables (" & tarpTables(i).SheetName & ")"
                ' Each table reports the midpoint of its share of the bar. With 4 tables and i =
                ' 1, (1.5/4)*100 = 37.5, which is stored into the Integer Value property with
                ' implicit rounding.
                Progress.Value = (i + 0.5) / tarpTables.Count * 100
                Status.Panels(2).Text = Progress.Value.ToString & "%"
                ' DoEvents lets the form repaint and lets a cancel action clear IsRunning. That
                ' flag is checked immediately afterwards, so a cancel stops the run before the
                ' next worksheet is added. Exit For then falls through to the normal completion
                ' log.
                System.Windows.Forms.Application.DoEvents()
                If IsRunning = False Then
                    If Not IsNothing(LogStream) Then LogStream.WriteLine("User Cancelled operation")
                    Exit For
                End If
            End If
            Step1 = Format(Now, "hh:mm:ss") & ": Adding Worksheet " & tarpTables(i).SheetName
            LogStream.WriteLine(Step1)
            If tarpPreference.DebugTable Then MsgBox(Step1)
            ' Sheets.Add inserts a new sheet into the workbook. Naming it after the table means a
            ' duplicate or invalid sheet name raises an error that ends in Errhandler.
            XLSheet = XLBook.Sheets.Add
            XLSheet.Name = tarpTables(i).SheetName
            Step1 = Format(Now, "hh:mm:ss") & ": Worksheet " & tarpTables(i).SheetName & " added"
            LogStream.WriteLine(Step1)
            If tarpPreference.DebugTable Then MsgBox(Step1)
            With XLSheet

                ' Parameter index 0 is never examined; parameters run from 1 to the upper bound.
                ' The table becomes dynamic as soon as one parameter passes all tests. A parameter
                ' fails if it is a difference (contains "-"), a Min(...)/Max(...) composite, a
                ' NodeInfo column, or comes from a transposed dataset. A dynamic table reserves
                ' three extra rows at the top for the sheet and parameter dropdowns.
                IsDynamic = False
                DynColHeaderOffset = 0
                If tarpPreference.EnableDynamicColumns Then
                    Step1 = Format(Now, "hh:mm:ss") & ": Checking for Dynamic Column possibilities"
                    LogStream.WriteLine(Step1)
                    If tarpPreference.DebugTable Then MsgBox(Step1)

                    For x = 1 To tarpTables(i).Parameters.GetUpperBound(0)
                        IsDynamic = True
                        'Check if Different Units Used
                        If tarpTables(i).Parameters(x).IndexOf("-") <> -1 Then
                            IsDynamic = False
                        ElseIf tarpTables(i).SourceSheets(x) Like "Min(*" Then
                            IsDynamic = False
                        ElseIf tarpTables(i).SourceSheets(x) Like "Max(*" Then
                            IsDynamic = False
                        ElseIf tarpTables(i).SourceSheets(x) = "NodeInfo" Then
                            IsDynamic = False
                        ElseIf tarpDataSets(tarpTables(i).SourceSheets(x)).TransposeOutput Then
                            IsDynamic = False
                        End If
                        If IsDynamic Then
                            DynColHeaderOffset = 3
                            Exit For
                        End If
                    Next x
                End If

                ' The limit header is read only when some parameter is sourced from NodeInfo, and
                ' only once per table, because of the Exit For. Its first line is split on commas
                ' into LimitParams. Entries from index 1 are later matched against parameter names
                ' to find limit columns. LimitParams is declared outside the table loop, so an
                ' empty LimitFile leaves the previous table's header in place.
                For x = 1 To tarpTables(i).Parameters.GetUpperBound(0)
                    If tarpTables(i).SourceSheets(x) = "NodeInfo" Then
                        If AdditionalFiles.LimitFile <> "" Then
                            If fso.FileExists(AdditionalFiles.LimitFile) Then
                                With OpenStreamReader(AdditionalFiles.LimitFile, True, True, True)
                                    StartLine = .ReadLine()
                                    If IsNothing(StartLine) Then
                                        ' An empty limit file resets LimitParams to a single
                                        ' element, so no limit name can match later.
                                        MsgBox("No Valid Limit Header Found")
                                        ReDim LimitParams(0)
                                    Else
                                        LimitParams = Common.ParseString(StartLine, ",", z, True)
                                    End If
                                End With
                            Else
                                MsgBox("Limit file " & AdditionalFiles.LimitFile & " not found")
                                ReDim LimitParams(0)
                            End If
                        End If
                        Exit For
                    End If
                Next x

                Step1 = Format(Now, "hh:mm:ss") & ": Adding Nodes to Table"
                LogStream.WriteLine(Step1)
                If tarpPreference.DebugTable Then MsgBox(Step1)
                ' UniqueMMA counts only the rows actually printed. Entries shaped like "--- name
                ' ---" are type headings and are skipped here. The k-th printed node lands on row
                ' 3 + DynColHeaderOffset + k: row 4 for a plain table, row 7 for a dynamic one.
                Dim UniqueMMA As Long = 0
                For x = 1 To tarpTables(i).NodeNos.GetUpperBound(0)
                    ' The pattern is three dashes, a space, any text, a space and three dashes,
                    ' for example "--- Pumps ---".
                    If tarpTables(i).NodeNos(x) Like "[-][-][-] * [-][-][-]" Then
                        'This is a mean maximum average line, and therefore does not get printed in the table
                    Else
                        UniqueMMA += 1
                        ' A node name that matches a group name (case-insensitive, group name
                        ' trimmed) is padded on both sides by 2*(level-1) spaces; level 3 gives
                        ' four spaces each side. The padding is symmetric so the lookup formulas
                        ' can strip it again by halving the difference between LEN and LEN(TRIM).
                        ' A matched group whose level is outside 1 to 5 leaves the cell empty,
                        ' because Exit For still runs.
                        For y = 0 To tarpGroups.Count - 1
                            If tarpTables(i).NodeNos(x).ToUpper = tarpGroups(y).GroupName.Trim.ToUpper Then
                                If tarpGroups(y).GroupLevel = 1 Then
                                    .Cells(3 + DynColHeaderOffset + UniqueMMA, HeaderColAdjust + 1).value = tarpTables(i).NodeNos(x)
                                ElseIf tarpGroups(y).GroupLevel = 2 Then
                                    .Cells(3 + DynColHeaderOffset + UniqueMMA, HeaderColAdjust + 1).value = "  " & tarpTables(i).NodeNos(x) & "  "
                                ElseIf tarpGroups(y).GroupLevel = 3 Then
                                    .Cells(3 + DynColHeaderOffset + UniqueMMA, HeaderColAdjust + 1).value = "    " & tarpTables(i).NodeNos(x) & "    "
                                ElseIf tarpGroups(y).GroupLevel = 4 Then
                                    .Cells(3 + DynColHeaderOffset + UniqueMMA, HeaderColAdjust + 1).value = "      " & tarpTables(i).NodeNos(x) & "      "
                                ElseIf tarpGroups(y).GroupLevel = 5 Then
                                    .Cells(3 + DynColHeaderOffset + UniqueMMA, HeaderColAdjust + 1).value = "        " & tarpTables(i).NodeNos(x) & "        "
                                End If
                                Exit For
                            End If
                        Next y
                        ' y equals tarpGroups.Count only when the group loop finished without a
                        ' match, including when there are no groups at all. In that case the name
                        ' is written unpadded.
                        If y = tarpGroups.Count Then
                            .Cells(3 + DynColHeaderOffset + UniqueMMA, HeaderColAdjust + 1).value = tarpTables(i).NodeNos(x)
                        End If
                        .Cells(3 + DynColHeaderOffset + UniqueMMA, HeaderColAdjust + 1).horizontalalignment = Excel.XlHAlign.xlHAlignCenter
                    End If
                Next x

                ' The description formula looks up the node name from column B in NodeInfo column
                ' C. It returns NodeInfo column B when that is not blank, otherwise column A,
                ' otherwise an empty string, and an empty string when the node is not found.
                If HeaderColAdjust = 1 Then
                    Step1 = Format(Now, "hh:mm:ss") & ": Adding Descriptions to Table"
                    LogStream.WriteLine(Step1)
                    If tarpPreference.DebugTable Then MsgBox(Step1)
                    Dim DescriptionFormula As String
                    ' Application.Version is converted to a number. Major version 12 and later
                    ' accept whole-column references, while the older branch bounds the first
                    ' MATCH to rows 1 to 65536.
                    If CType(XLSheet.Application.Version().ToString().Trim(), Single) >= 12 Then
                        DescriptionFormula = "=IF(ISERROR(MATCH(B" & (4 + DynColHeaderOffset).ToString & ",'NodeInfo'!$C:$C,0)),""""," & _
                                    "IF(INDEX('NodeInfo'!$B:$B,MATCH(B" & (4 + DynColHeaderOffset).ToString & ",'NodeInfo'!$C:$C,0))<>""""," & _
                                    "INDEX('NodeInfo'!$B:$B,MATCH(B" & (4 + DynColHeaderOffset).ToString & ",'NodeInfo'!$C:$C,0))," & _
                                    "IF(INDEX('NodeInfo'!$A:$A,MATCH(B" & (4 + DynColHeaderOffset).ToString & ",'NodeInfo'!$C:$C,0))<>""""," & _
                                    "INDEX('NodeInfo'!$A:$A,MATCH(B" & (4 + DynColHeaderOffset).ToString & ",'NodeInfo'!$C:$C,0))," & _
                                    """"")))"
                    Else
                        DescriptionFormula = "=IF(ISERROR(MATCH(B" & (4 + DynColHeaderOffset).ToString & ",'NodeInfo'!$C$1:$C$65536,0)),""""," & _
                                    "IF(INDEX('NodeInfo'!$B:$B,MATCH(B" & (4 + DynColHeaderOffset).ToString & ",'NodeInfo'!$C:$C,0))<>""""," & _
                                    "INDEX('NodeInfo'!$B:$B,MATCH(B" & (4 + DynColHeaderOffset).ToString & ",'NodeInfo'!$C:$C,0))," & _
                                    "IF(INDEX('NodeInfo'!$A:$A,MATCH(B" & (4 + DynColHeaderOffset).ToString & ",'NodeInfo'!$C:$C,0))<>""""," & _
                                    "INDEX('NodeInfo'!$A:$A,MATCH(B" & (4 + DynColHeaderOffset).ToString & ",'NodeInfo'!$C:$C,0))," & _
                                    """"")))"
                    End If
                    ' The formula is written once on the first data row. FillDown then copies it
                    ' to the remaining UniqueMMA-1 rows, and the relative B row reference advances
                    ' with each row.
                    .Cells(3 + DynColHeaderOffset + 1, HeaderColAdjust).formula = DescriptionFormula
                    If UniqueMMA > 1 Then
                        .Range(.Cells(3 + DynColHeaderOffset + 1, HeaderColAdjust).address & ":" & .Cells(3 + DynColHeaderOffset + UniqueMMA, HeaderColAdjust).address).FillDown()
                    End If
                End If

                ' The node-name column is auto-fitted before any parameter columns are filled, so
                ' its width reflects the padded names.
                XLSheet.Columns(IIf(HeaderColAdjust = 0, "A:A", "B:B")).EntireColumn.AutoFit()
                ' Each parameter x occupies column HeaderColAdjust + x + 1. With descriptions on,
                ' parameter 1 is column C; without them it is column B.
                For x = 1 To tarpTables(i).Parameters.GetUpperBound(0)
                    ' IsNonNode repeats the dynamic test for this column alone. Only columns that
                    ' pass, and only when dynamic columns are enabled, get dropdowns and the
                    ' INDIRECT formula.
                    IsNonNode = True
                    Step1 = Format(Now, "hh:mm:ss") & ": Checking if Column " & x & " can be dyanmic"
                    LogStream.WriteLine(Step1)
                    If tarpPreference.DebugTable Then MsgBox(Step1)
                    'Check if Different Units Used
                    If tarpTables(i).Parameters(x).IndexOf("-") <> -1 Then
                        IsNonNode = False
                    ElseIf tarpTables(i).SourceSheets(x) Like "Min(*" Then
                        IsNonNode = False
                    ElseIf tarpTables(i).SourceSheets(x) Like "Max(*" Then
                        IsNonNode = False
                    ElseIf tarpTables(i).SourceSheets(x) = "NodeInfo" Then
                        IsNonNode = False
                    ElseIf tarpDataSets(tarpTables(i).SourceSheets(x)).TransposeOutput Then
                        IsNonNode = False
                    End If

                    ' Extracts the bare column letter from an absolute address. "$D$1" split on
                    ' "$" gives "", "D", "1", so element 1 is "D".
                    Dim MMAColumnLetter As String = .Cells(1, HeaderColAdjust + x + 1).address.ToString
                    Dim ColSplit() As Char = {"$"}
                    Dim ColumnSplit() As String = MMAColumnLetter.Split(ColSplit)
                    Dim ColumnFirst As String = ColumnSplit(1)
                    ' Strips trailing group padding from the node cell in row 7, the first data
                    ' row of a dynamic table, while keeping any leading padding. For "  G1  ", LEN
                    ' is 6 and TRIM gives 2, so MID keeps 6 - (6-2)/2 = 4 characters: "  G1".
                    ColumnOffsetFormula = "MID($" & IIf(HeaderColAdjust = 0, "A", "B") & "7,1,LEN($" & IIf(HeaderColAdjust = 0, "A", "B") & "7)-(LEN($" & _
                                                                            IIf(HeaderColAdjust = 0, "A", "B") & "7)-LEN(TRIM($" & IIf(HeaderColAdjust = 0, "A", "B") & "7)))/2)"
                    If tarpTables(i).SheetsOnTop Then
                        Dim RowRef As String = IIf(HeaderColAdjust = 0, "A", "B")
                        If CType(XLSheet.Application.Version().ToString().Trim(), Single) >= 12 Then
                            LastUniqueMMA = "IF(AND(C$4=""Min"",COUNTIF('NodeInfo'!$D$2:$H$131072,TRIM(" & RowRef & "7))<>0,COUNTIF(INDIRECT(""'"" & C$1 & ""'!$D$2:$D$131072"",TRUE),""Min"" & TRIM(" & RowRef & "7))<>0),""Min"" & TRIM(" & RowRef & "7)," & _
                                              "IF(AND(C$4=""Max"",COUNTIF('NodeInfo'!$D$2:$H$131072,TRIM(" & RowRef & "7))<>0,COUNTIF(INDIRECT(""'"" & C$1 & ""'!$D$2:$D$131072"",TRUE),""Max"" & TRIM(" & RowRef & "7))<>0),""Max"" & TRIM(" & RowRef & "7)," & _
                                              "MID($" & IIf(HeaderColAdjust = 0, "A", "B") & "7,1,LEN($" & RowRef & "7)-(LEN($" & RowRef & "7)-LEN(TRIM($" & RowRef & "7)))/2)))"
                        Else
                            LastUniqueMMA = "IF(AND(C$4=""Min"",COUNTIF('NodeInfo'!$D$2:$H$65536,TRIM(" & RowRef & "7))<>0,COUNTIF(INDIRECT(""'"" & C$1 & ""'!$D$2:$D$65536"",TRUE),""Min"" & TRIM(" & RowRef & "7))<>0),""Min"" & TRIM(" & RowRef & "7)," & _
                                             "IF(AND(C$4=""Max"",COUNTIF('NodeInfo'!$D$2:$H$65536,TRIM(" & RowRef & "7))<>0,COUNTIF(INDIRECT(""'"" & C$1 & ""'!$D$2:$D$65536"",TRUE),""Max"" & TRIM(" & RowRef & "7))<>0),""Max"" & TRIM(" & RowRef & "7)," & _
                                             "MID($" & IIf(HeaderColAdjust = 0, "A", "B") & "7,1,LEN($" & RowRef & "7)-(LEN($" & RowRef & "7)-LEN(TRIM($" & RowRef & "7)))/2)))"
                        End If
                    End If
                    DynamicColumnOffsetFormula = "MID($" & IIf(HeaderColAdjust = 0, "A", "B") & "7,1+(LEN($" & IIf(HeaderColAdjust = 0, "A", "B") & "7)-LEN(TRIM($" & _
                                                                                                    IIf(HeaderColAdjust = 0, "A", "B") & "7)))/2,LEN(TRIM($" & IIf(HeaderColAdjust = 0, "A", "B") & ")))"
                    ' Dynamic column layout: row 1 holds a sheet dropdown and row 2 a parameter
                    ' dropdown. Rows 4 and 5 echo the chosen sheet and the parameter name, and row
                    ' 7 downwards holds the data lookup driven by those cells.
                    If IsNonNode And tarpPreference.EnableDynamicColumns Then
                        Step1 = Format(Now, "hh:mm:ss") & ": Column " & x & " is dynamic"
                        LogStream.WriteLine(Step1)
                        If tarpPreference.DebugTable Then MsgBox(Step1)
                        Step1 = Format(Now, "hh:mm:ss") & ": Adding Validation Dropdowns"
                        LogStream.WriteLine(Step1)
                        If tarpPreference.DebugTable Then MsgBox(Step1)
                        With .Cells(1, HeaderColAdjust + x + 1).validation
                            ' Type 3, AlertStyle 1 and Operator 1 are the list validation, stop
                            ' alert and between values of the Excel validation enums. Formula1 is
                            ' the fixed comma list built in SheetDropdown.
                            .add(Type:=3, AlertStyle:=1, Operator:=1, Formula1:=SheetDropdown)
                            .IgnoreBlank = True
                            .InCellDropdown = True
                            .InputTitle = ""
                            .ErrorTitle = ""
                            .InputMessage = ""
                            .ErrorMessage = "ERROR:: Invalid Sheet Name entered.  Please make sure that Sheet Names have not been chaged." & Chr(13) & Chr(10) & _
                                  "If they have been changed, then the Validation list must be changed manually using the menu: Data->Validation"
                            .ShowInput = False
                            .ShowError = True
                        End With

                        Dim Sheet1, Param1 As String
                        Sheet1 = tarpTables(i).SourceSheets(x)
                        Param1 = tarpTables(i).Parameters(x)
                        If Sheet1 = "NodeInfo" Then Param1 = "Limit"
                        Step1 = Format(Now, "hh:mm:ss") & ": Adding Sheet List"
                        LogStream.WriteLine(Step1)
                        If tarpPreference.DebugTable Then MsgBox(Step1)
                        ' The sheet name is written after validation is added, so it is the
                        ' dropdown's initial selection.
                        .Cells(1, HeaderColAdjust + x + 1).value = Sheet1
                        ' Maps LeftColumnCount 1 to 5 onto the letters C to G, that is column
                        ' LeftColumnCount+2, the first data column of a source sheet. That column
                        ' starts the parameter header row used by the dropdown below.
                        Select Case LeftColumnCount - 1
                            Case Is = 0
                                ValidationColumn = "C"
                            Case Is = 1
                                ValidationColumn = "D"
                            Case Is = 2
                                ValidationColumn = "E"
                            Case Is = 3
                                ValidationColumn = "F"
                            Case Is = 4
                                ValidationColumn = "G"
                            Case Else
                                MsgBox("LeftColumnCount is not between 1 and 5")
                                Stop
                        End Select
                        ' The parameter list is the selected sheet's row 1 from ValidationColumn
                        ' to IV, read through INDIRECT so it follows whatever sheet is chosen in
                        ' row 1. With $C$1 and LeftColumnCount 3, the source is =INDIRECT("'" &
                        ' $C$1 & "'!E1:IV1",TRUE).
                        .Cells(2, HeaderColAdjust + x + 1).validation.add(Type:=3, AlertStyle:=1, Operator:=1, Formula1:="=INDIRECT(""'"" & " & .Cells(1, HeaderColAdjust + x + 1).address & " & ""'!" & ValidationColumn & "1:IV1"",TRUE)")
                        .Columns(ColumnFirst & ":" & ColumnFirst).HorizontalAlignment = Excel.XlHAlign.xlHAlignCenter

                        ' Builds the initial parameter label "(n) name", where n is the column
                        ' number of that parameter on the source sheet. With 10 output time steps,
                        ' LeftColumnCount 3, IncludeMin and IncludeAvg True, Min is "(15) Min",
                        ' Avg "(16) Avg" and Max "(17) Max". A numeric parameter 2 becomes "(7) "
                        ' followed by that dataset's OutputTimeSteps(2) text.
                        Select Case Param1
                            Case "Min"
                                Param1 = "(" & (tarpDataSets(Sheet1).NoOutputTimeSteps + LeftColumnCount + 2).ToString & ") Min"
                            Case "Avg"
                                Param1 = "(" & (tarpDataSets(Sheet1).NoOutputTimeSteps + IIf(tarpDataSets(Sheet1).IncludeMin, 1, 0) + LeftColumnCount + 2).ToString & ") Avg"
                            Case "Max"
                                Param1 = "(" & (tarpDataSets(Sheet1).NoOutputTimeSteps + IIf(tarpDataSets(Sheet1).IncludeMin, 1, 0) + IIf(tarpDataSets(Sheet1).IncludeAvg, 1, 0) + LeftColumnCount + 2).ToString & ") Max"
                            Case "SS"
                                Param1 = "(" & (tarpDataSets(Sheet1).SSIndexFiltered + LeftColumnCount + 2) & ") SS"
                            Case "Limit"
                                Stop
                            Case Else
                                Param1 = "(" & (CType(Param1, Double) + LeftColumnCount + 2).ToString & ") " & tarpDataSets(Sheet1).OutputTimeSteps(Param1)
                        End Select

                        Step1 = Format(Now, "hh:mm:ss") & ": Adding Parameter List"
                        LogStream.WriteLine(Step1)
                        If tarpPreference.DebugTable Then MsgBox(Step1)
                        .Cells(2, HeaderColAdjust + x + 1).value2 = Param1
                        Step1 = Format(Now, "hh:mm:ss") & ": Adding Sheet/Parameter Lookups"
                        LogStream.WriteLine(Step1)
                        If tarpPreference.DebugTable Then MsgBox(Step1)
                        ' Row 4 or 5 holds the sheet name copied from row 1, and the other holds
                        ' the parameter text after ")" in row 2. For "(15) Min", FIND gives 4 and
                        ' MID(...,5,4) returns " Min" with its leading space, which the row-7
                        ' formula removes with TRIM.
                        If tarpTables(i).SheetsOnTop Then
                            .Cells(4, HeaderColAdjust + x + 1).formula = "=IF(" & ColumnFirst & "1=""""," & Chr(34) & Chr(34) & "," & ColumnFirst & "1)"

                            .Cells(5, HeaderColAdjust + x + 1).formula = "=IF(" & ColumnFirst & "2=""""," & Chr(34) & Chr(34) & ",MID(" & ColumnFirst & "2,FIND("")""," & _
                                ColumnFirst & "2)+1,LEN(" & ColumnFirst & "2)-FIND("")""," & ColumnFirst & "2)))"
                        Else
                            .Cells(4, HeaderColAdjust + x + 1).formula = "=IF(" & ColumnFirst & "2=""""," & Chr(34) & Chr(34) & ",MID(" & ColumnFirst & "2,FIND("")""," & _
                                ColumnFirst & "2)+1,LEN(" & ColumnFirst & "2)-FIND("")""," & ColumnFirst & "2)))"

                            .Cells(5, HeaderColAdjust + x + 1).formula = "=IF(" & ColumnFirst & "1=""""," & Chr(34) & Chr(34) & "," & ColumnFirst & "1)"
                        End If

                        Step1 = Format(Now, "hh:mm:ss") & ": Adding Data Lookups"
                        LogStream.WriteLine(Step1)
                        If tarpPreference.DebugTable Then MsgBox(Step1)

                        ' The long formula below may be rejected by Excel when it is assigned.
                        ' Errors are therefore trapped only around that assignment, Err.Number
                        ' selects a shorter fallback formula, and handling returns to Errhandler
                        ' afterwards.
                        On Error Resume Next
                        ' DynamicColumnFormula is the letter of column LeftColumnCount+1, the node
                        ' key column on the source sheet: B for 1 through F for 5. An out-of-range
                        ' count shows a message and keeps the previous letter.
                        Select Case LeftColumnCount - 1
                            Case Is = 0
                                DynamicColumnFormula = "B"
                            Case Is = 1
                                DynamicColumnFormula = "C"
                            Case Is = 2
                                DynamicColumnFormula = "D"
                            Case Is = 3
                                DynamicColumnFormula = "E"
                            Case Is = 4
                                DynamicColumnFormula = "F"
                            Case Else
                                MsgBox("Error: LeftColumnCount is not between 1 and 5")
                        End Select
                        ' Row-7 lookup. It shows "Bad Node" when the node is not in the source key
                        ' column, "Bad Col" when the number in parentheses in row 2 is not an
                        ' integer, and "Bad Sheet" when row 4 is blank. Otherwise the value comes
                        ' from INDIRECT R1C1 references on the sheet named in row 4, using the
                        ' column number taken from row 2. When row 5 is Min or Max, the node
                        ' appears in NodeInfo D:H and a prefixed name such as "MinN1" exists, the
                        ' prefixed row is used and the plain-row term is multiplied by 0.
                        ' Otherwise only the plain-node row counts.
                        ConditionFormat = "=IF(ISERROR(MATCH(" & ColumnOffsetFormula & ",'" & tarpTables(i).SourceSheets(x) & "'!$" & DynamicColumnFormula & ":$" & DynamicColumnFormula & ",0)),""Bad Node""," & _
                                "IF(ISERROR(INT(MID(" & ColumnFirst & "$2,2,FIND("")""," & ColumnFirst & "$2)-2))),""Bad Col""," & _
                                "IF(" & ColumnFirst & "$4="""",""Bad Sheet""," & _
                                "IF(AND(OR(TRIM(" & ColumnFirst & "$5)=""Min"",TRIM(" & ColumnFirst & "$5)=""Max"")," & _
                                "COUNTIF('NodeInfo'!$D:$H,TRIM($" & IIf(HeaderColAdjust = 0, "A", "B") & "7))<>0," & _
                                "COUNTIF(INDIRECT(""'"" & " & ColumnFirst & "$4 & ""'!$D:$D"",TRUE),TRIM(" & ColumnFirst & "$5) & TRIM($" & IIf(HeaderColAdjust = 0, "A", "B") & "7))<>0)," & _
                                "INDIRECT(""'"" & " & ColumnFirst & "$4 & ""'!R"" & MATCH(TRIM(" & ColumnFirst & "$5) & TRIM($" & IIf(HeaderColAdjust = 0, "A", "B") & "7), INDIRECT(""'"" & " & ColumnFirst & _
                                "$4 & ""'!R1C" & (LeftColumnCount + 2).ToString & ":R65536C" & (LeftColumnCount + 2).ToString & """,FALSE),0) & " & _
                                """C"" & MID(" & ColumnFirst & "$2,2,FIND("")""," & ColumnFirst & "$2)-2),FALSE),0)+" & _
                                "IF(AND(OR(TRIM(" & ColumnFirst & "$5)=""Min"",TRIM(" & ColumnFirst & "$5)=""Max"")," & _
                                "COUNTIF('NodeInfo'!$D:$H,TRIM($" & IIf(HeaderColAdjust = 0, "A", "B") & "7))<>0," & _
                                "COUNTIF(INDIRECT(""'"" & " & ColumnFirst & "$4 & ""'!$" & DynamicColumnFormula & ":$" & DynamicColumnFormula & """,TRUE),TRIM(" & ColumnFirst & "$5) & TRIM($" & IIf(HeaderColAdjust = 0, "A", "B") & "7))<>0),0,1) * " & _
                                "INDIRECT(""'"" & " & ColumnFirst & "$4 & ""'!R"" & MATCH(" & ColumnOffsetFormula & ", INDIRECT(""'"" & " & ColumnFirst & _
                                "$4 & ""'!R1C" & LeftColumnCount + 1 & ":R65536C" & LeftColumnCount + 1 & """,FALSE),0) & " & _
                                """C"" & MID(" & ColumnFirst & "$2,2,FIND("")""," & ColumnFirst & "$2)-2),FALSE))))"

                        .Cells(7, HeaderColAdjust + x + 1).formula = ConditionFormat
                        ' The fallback drops the Min/Max prefix handling and matches the node in
                        ' column D of the table's own source sheet, with row limits chosen by
                        ' Excel version.
                        If Err.Number Then
                            If CType(XLSheet.Application.Version().ToString().Trim(), Single) >= 12 Then
                                .Cells(7, HeaderColAdjust + x + 1).formula = "=IF(ISERROR(MATCH(" & ColumnOffsetFormula & ",'" & tarpTables(i).SourceSheets(x) & "'!$D$1:$D$131072,0))," & _
                                """Bad Node""," & _
                                "IF(ISERROR(INT(MID(" & ColumnFirst & "$2,2,FIND("")""," & ColumnFirst & "$2)-2))),""Bad Col""," & _
                                "IF(" & ColumnFirst & "$4="""",""Bad Sheet"",INDIRECT(""'"" & " & ColumnFirst & "$4 & ""'!R"" & MATCH(" & ColumnOffsetFormula & ",'" & _
                                tarpTables(i).SourceSheets(x) & "'!$D$1:$D$131072,0) & ""C"" & MID(" & ColumnFirst & "$2,2,FIND("")""," & ColumnFirst & "$2)-2),FALSE))))"
                            Else
                                .Cells(7, HeaderColAdjust + x + 1).formula = "=IF(ISERROR(MATCH(" & ColumnOffsetFormula & ",'" & tarpTables(i).SourceSheets(x) & "'!$D$1:$D$65536,0))," & _
                                """Bad Node""," & _
                                "IF(ISERROR(INT(MID(" & ColumnFirst & "$2,2,FIND("")""," & ColumnFirst & "$2)-2))),""Bad Col""," & _
                                "IF(" & ColumnFirst & "$4="""",""Bad Sheet"",INDIRECT(""'"" & " & ColumnFirst & "$4 & ""'!R"" & MATCH(" & ColumnOffsetFormula & ",'" & _
                                tarpTables(i).SourceSheets(x) & "'!$D$1:$D$65536,0) & ""C"" & MID(" & ColumnFirst & "$2,2,FIND("")""," & ColumnFirst & "$2)-2),FALSE))))"
                            End If
                            Err.Clear()
                        End If

                        On Error GoTo Errhandler

                        ' The number format is set on the first data row before FillDown, so it is
                        ' copied along with the formula.
                        .Cells(7, HeaderColAdjust + x + 1).numberformat = tarpTables(i).NumericFormat

                        If UniqueMMA > 1 Then
                            ' Copies row 7's formula and format to rows 7 through 6 + UniqueMMA.
                            ' With 5 nodes, that is rows 7 to 11.
                            .Range(ColumnFirst & "7:" & ColumnFirst & (6 + UniqueMMA).ToString).FillDown()
                        End If

                    Else

                        ColumnOffsetFormula = "MID(RC" & IIf(HeaderColAdjust = 0, "1", "2") & ",1,LEN(RC" & IIf(HeaderColAdjust = 0, "1", "2") & ")-(LEN(RC" & IIf(HeaderColAdjust = 0, "1", "2") & ")-LEN(TRIM(RC" & IIf(HeaderColAdjust = 0, "1", "2") & ")))/2)"
                        ' R1C1 node key for fixed columns. RC1 or RC2 is the node cell in the same
                        ' row, so the formula stays correct after FillDown. If row 2 of this
                        ' column reads Min and the trimmed node is listed in NodeInfo columns 4 to
                        ' 7 and the source sheet's key column LeftColumnCount+1 holds "Min" plus
                        ' the node, the key becomes that prefixed name. A Max row gives a "Max"
                        ' prefix the same way; otherwise the key is the node with trailing padding
                        ' removed.
                        If CType(XLSheet.Application.Version().ToString().Trim(), Single) >= 12 Then
                            ColumnOffsetFormula = "IF(AND(R2C=""Min"",COUNTIF('NodeInfo'!R2C4:R131072C7,TRIM(RC" & IIf(HeaderColAdjust = 0, "1", "2") & "))<>0,COUNTIF('" & tarpTables(i).SourceSheets(x) & "'!R2C" & (LeftColumnCount + 1).ToString & ":R131072C" & (LeftColumnCount + 1).ToString & ",""Min"" & TRIM(RC" & IIf(HeaderColAdjust = 0, "1", "2") & "))<>0),""Min"" & TRIM(RC" & IIf(HeaderColAdjust = 0, "1", "2") & ")," & _
                                            "IF(AND(R2C=""Max"",COUNTIF('NodeInfo'!R2C4:R131072C7,TRIM(RC" & IIf(HeaderColAdjust = 0, "1", "2") & "))<>0,COUNTIF('" & tarpTables(i).SourceSheets(x) & "'!R2C" & (LeftColumnCount + 1).ToString & ":R131072C" & (LeftColumnCount + 1).ToString & ",""Min"" & TRIM(RC" & IIf(HeaderColAdjust = 0, "1", "2") & "))<>0),""Max"" & TRIM(RC" & IIf(HeaderColAdjust = 0, "1", "2") & ")," & _
                                            "MID(RC" & IIf(HeaderColAdjust = 0, "1", "2") & ",1,LEN(RC" & IIf(HeaderColAdjust = 0, "1", "2") & ")-(LEN(RC" & IIf(HeaderColAdjust = 0, "1", "2") & ")-LEN(TRIM(RC" & IIf(HeaderColAdjust = 0, "1", "2") & ")))/2)))"
                        Else
                            ColumnOffsetFormula = "IF(AND(R2C=""Min"",COUNTIF('NodeInfo'!R2C4:R65536C7,TRIM(RC" & IIf(HeaderColAdjust = 0, "1", "2") & "))<>0,COUNTIF('" & tarpTables(i).SourceSheets(x) & "'!R2C" & (LeftColumnCount + 1).ToString & ":R65536C" & (LeftColumnCount + 1).ToString & ",""Min"" & TRIM(RC" & IIf(HeaderColAdjust = 0, "1", "2") & "))<>0),""Min"" & TRIM(RC" & IIf(HeaderColAdjust = 0, "1", "2") & ")," & _
                            "IF(AND(R2C=""Max"",COUNTIF('NodeInfo'!R2C4:R65536C7,TRIM(RC" & IIf(HeaderColAdjust = 0, "1", "2") & "))<>0,COUNTIF('" & tarpTables(i).SourceSheets(x) & "'!R2C" & (LeftColumnCount + 1).ToString & ":R65536C" & (LeftColumnCount + 1).ToString & ",""Min"" & TRIM(RC" & IIf(HeaderColAdjust = 0, "1", "2") & "))<>0),""Max"" & TRIM(RC" & IIf(HeaderColAdjust = 0, "1", "2") & ")," & _
                            "MID(RC" & IIf(HeaderColAdjust = 0, "1", "2") & ",1,LEN(RC" & IIf(HeaderColAdjust = 0, "1", "2") & ")-(LEN(RC" & IIf(HeaderColAdjust = 0, "1", "2") & ")-LEN(TRIM(RC" & IIf(HeaderColAdjust = 0, "1", "2") & ")))/2)))"
                        End If
                        ' Removes group padding from both sides of the node name, for NodeInfo
                        ' lookups. For "    N5    " (length 10, trimmed length 2), MID starts at 1
                        ' + 8/2 = 5 and takes 2 characters, giving "N5".
                        DynamicColumnOffsetFormula = "MID(RC" & IIf(HeaderColAdjust = 0, "1", "2") & ",1+(LEN(RC" & IIf(HeaderColAdjust = 0, "1", "2") & ")-LEN(TRIM(RC" & _
                                                               IIf(HeaderColAdjust = 0, "1", "2") & ")))/2,LEN(TRIM(RC" & IIf(HeaderColAdjust = 0, "1", "2") & ")))"

                        Step1 = Format(Now, "hh:mm:ss") & ": Column " & x & " is not dynamic"
                        LogStream.WriteLine(Step1)
                        If tarpPreference.DebugTable Then MsgBox(Step1)
                        .Columns(ColumnFirst & ":" & ColumnFirst).HorizontalAlignment = Excel.XlHAlign.xlHAlignCenter
                        ' SheetsOnTop decides which of the two header rows holds the sheet name
                        ' and which holds the parameter. The conditional formats below search the
                        ' parameter row to find their key column.
                        If tarpTables(i).SheetsOnTop Then
                            .Cells(1 + DynColHeaderOffset, HeaderColAdjust + x + 1).value2 = tarpTables(i).SourceSheets(x)
                            .Cells(2 + DynColHeaderOffset, HeaderColAdjust + x + 1).value2 = tarpTables(i).Parameters(x)
                        Else
                            .Cells(1 + DynColHeaderOffset, HeaderColAdjust + x + 1).value2 = tarpTables(i).Parameters(x)
                            .Cells(2 + DynColHeaderOffset, HeaderColAdjust + x + 1).value2 = tarpTables(i).SourceSheets(x)
                        End If
                        ' A composite source such as "Max(S1;S2)" has its wrapper removed:
                        ' Substring(4, 10-5) gives "S1;S2". That is split on ";", each sheet is
                        ' paired with the same parameter, and the results are combined under =MIN(
                        ' or =MAX(.
                        If (tarpTables(i).SourceSheets(x).Length > 3 AndAlso tarpTables(i).SourceSheets(x).Substring(0, 4) = "Min(") OrElse _
                            (tarpTables(i).SourceSheets(x).Length > 3 AndAlso tarpTables(i).SourceSheets(x).Substring(0, 4) = "Max(") Then
                            Step1 = Format(Now, "hh:mm:ss") & ": Adding Min/Max Sheets"
                            LogStream.WriteLine(Step1)
                            If tarpPreference.DebugTable Then MsgBox(Step1)
                            SheetList = Common.ParseString(tarpTables(i).SourceSheets(x).Substring(4, tarpTables(i).SourceSheets(x).Length - 5), ";", z, True)
                            ReDim ParamList(SheetList.GetUpperBound(0))
                            For z = 0 To SheetList.GetUpperBound(0)
                                ParamList(z) = tarpTables(i).Parameters(x)
                            Next z
                            ConditionFormat = IIf(tarpTables(i).SourceSheets(x).Substring(0, 4) = "Min(", "=MIN(", "=MAX(")
                        ElseIf tarpTables(i).Parameters(x).IndexOf("-") <> -1 OrElse _
                            (Not tarpTables(i).SourceSheets(x) = "NodeInfo" AndAlso tarpDataSets(tarpTables(i).SourceSheets(x)).TransposeOutput) Then

                            Step1 = Format(Now, "hh:mm:ss") & ": Adding Difference or Transposed Data"
                            LogStream.WriteLine(Step1)
                            If tarpPreference.DebugTable Then MsgBox(Step1)
                            ' For a difference, the source sheets and parameters are split on "-"
                            ' into matching lists, and the terms are later joined with "-" inside
                            ' "=(".
                            If tarpTables(i).Parameters(x).IndexOf("-") <> -1 Then
                                SheetList = Common.ParseString(tarpTables(i).SourceSheets(x), "-", z, True)
                                ParamList = Common.ParseString(tarpTables(i).Parameters(x), "-", z, True)
                                ConditionFormat = "=("
                            Else
                                ReDim SheetList(0)
                                SheetList(0) = tarpTables(i).SourceSheets(x)
                                ReDim ParamList(0)
                                ParamList(0) = tarpTables(i).Parameters(x)
                                ConditionFormat = "=("
                            End If
                        Else
                            Step1 = Format(Now, "hh:mm:ss") & ": Adding Simple Value"
                            LogStream.WriteLine(Step1)
                            If tarpPreference.DebugTable Then MsgBox(Step1)
                            ReDim SheetList(0)
                            SheetList(0) = tarpTables(i).SourceSheets(x)
                            ReDim ParamList(0)
                            ParamList(0) = tarpTables(i).Parameters(x)
                            ConditionFormat = "=("
                        End If

                        ' Each sheet/parameter pair adds one term to ConditionFormat, and each
                        ' term ends with a comma that is later turned into a separator or the
                        ' closing bracket.
                        For z = 0 To SheetList.GetUpperBound(0)
                            SheetListAtom = SheetList(z)
                            ParamListAtom = ParamList(z)

                            ' A NodeInfo source is always treated as a limit lookup whatever
                            ' parameter was configured.
                            If SheetListAtom = "NodeInfo" Then ParamListAtom = "Limit"

                            ' Converts the parameter into a zero-based offset from the first data
                            ' column. Min is NoOutputTimeSteps, Avg and Max add one each for the
                            ' preceding Min and Avg columns when those exist, and SS uses
                            ' SSIndexFiltered. Limit becomes the marker "-1". Any other name drops
                            ' its first three and its last character and is truncated with Int.
                            Select Case ParamListAtom
                                Case Is = "Min"
                                    ParamListAtom = tarpDataSets(SheetListAtom).NoOutputTimeSteps.ToString
                                Case Is = "Avg"
                                    ParamListAtom = (tarpDataSets(SheetListAtom).NoOutputTimeSteps + IIf(tarpDataSets(SheetListAtom).IncludeMin, 1, 0)).ToString
                                Case Is = "Max"
                                    ParamListAtom = (tarpDataSets(SheetListAtom).NoOutputTimeSteps + IIf(tarpDataSets(SheetListAtom).IncludeMin, 1, 0) + IIf(tarpDataSets(SheetListAtom).IncludeAvg, 1, 0)).ToString
                                Case Is = "SS"
                                    ParamListAtom = (tarpDataSets(SheetListAtom).SSIndexFiltered).ToString
                                Case Is = "Limit"
                                    ParamListAtom = "-1"
                                Case Else
                                    ParamListAtom = ParamList(z)
                                    ParamListAtom = Int(ParamListAtom.Substring(3, ParamListAtom.Length - 4)).ToString
                            End Select

                            ' The SUMIF matches the R1C1 node key against the source key column
                            ' LeftColumnCount+1 and sums column offset + 2 + LeftColumnCount. With
                            ' LeftColumnCount 3 and offset 10, the key is column 4 and the sum is
                            ' column 15. Data rows start at 3. Transposed datasets swap rows and
                            ' columns, with the key in row LeftColumnCount+1 and data columns from
                            ' 3 to 16384 or 256.
                            If Not ParamListAtom = "-1" Then
                                If tarpDataSets(SheetListAtom).TransposeOutput Then
                                    If CType(XLBook.Application.Version(), Integer) >= 12 Then
                                        ' References here are built from RowChar and ColChar
                                        ' around row and column numbers and go into the cell
                                        ' through FormulaR1C1.
                                        ConditionFormat = ConditionFormat & "SUMIF('" & SheetListAtom & "'!" & RowChar & (LeftColumnCount + 1) & ColChar & "3:" & RowChar & (LeftColumnCount + 1) & ColChar & "16384," & ColumnOffsetFormula & ",'" & _
                                            SheetListAtom & "'!" & RowChar & CType(ParamListAtom, Double) + 2 + LeftColumnCount & ColChar & "3:" & RowChar & CType(ParamListAtom, Double) + 2 + LeftColumnCount & ColChar & "16384),"
                                    Else
                                        ConditionFormat = ConditionFormat & "SUMIF('" & SheetListAtom & "'!" & RowChar & (LeftColumnCount + 1) & ColChar & "3:" & RowChar & (LeftColumnCount + 1) & ColChar & "256," & ColumnOffsetFormula & ",'" & _
                                            SheetListAtom & "'!" & RowChar & CType(ParamListAtom, Double) + 2 + LeftColumnCount & ColChar & "3:" & RowChar & CType(ParamListAtom, Double) + 2 + LeftColumnCount & ColChar & "256),"
                                    End If
                                Else
                                    If CType(XLBook.Application.Version(), Integer) >= 12 Then
                                        ConditionFormat = ConditionFormat & "SUMIF('" & SheetListAtom & "'!" & RowChar & "3" & ColChar & (LeftColumnCount + 1).ToString & ":" & RowChar & "131072" & ColChar & (LeftColumnCount + 1).ToString & "," & ColumnOffsetFormula & ",'" & _
                                            SheetListAtom & "'!" & RowChar & "3" & ColChar & CType(ParamListAtom, Double) + 2 + LeftColumnCount & ":" & RowChar & "131072" & ColChar & CType(ParamListAtom, Double) + 2 + LeftColumnCount & "),"
                                    Else
                                        ConditionFormat = ConditionFormat & "SUMIF('" & SheetListAtom & "'!" & RowChar & "3" & ColChar & (LeftColumnCount + 1).ToString & ":" & RowChar & "65536" & ColChar & (LeftColumnCount + 1).ToString & "," & ColumnOffsetFormula & ",'" & _
                                            SheetListAtom & "'!" & RowChar & "3" & ColChar & CType(ParamListAtom, Double) + 2 + LeftColumnCount & ":" & RowChar & "65536" & ColChar & CType(ParamListAtom, Double) + 2 + LeftColumnCount & "),"
                                    End If
                                End If
                                ' Any occurrence of the column's full source text inside the
                                ' formula built so far is replaced by this term's sheet name.
                                ConditionFormat = ConditionFormat.Replace(tarpTables(i).SourceSheets(x), SheetList(z))
                                ' For differences, the term's trailing comma becomes "-". For two
                                ' terms t1 and t2, the text goes "=(t1-" then "=(t1-t2-", and the
                                ' final character is replaced by ")" after the loop.
                                If Not tarpTables(i).Parameters(x).IndexOf("-") = -1 Then Mid(ConditionFormat, ConditionFormat.Length, 1) = "-"
                            Else 'If the parameter is set to Limit, and the sheet is NodeInfo
                                ' Looks up the limit name among LimitParams from index 1. A match
                                ' at position y selects NodeInfo column 4 + LeftColumnCount + y; y
                                ' = 2 with LeftColumnCount 3 gives column 9. An unmatched name
                                ' keeps "-1" and clears the formula text.
                                For y = 1 To UBound(LimitParams)
                                    If ParamList(z) = LimitParams(y) Then
                                        ParamListAtom = (4 + LeftColumnCount + y).ToString
                                        Exit For
                                    End If
                                Next y

                                If ParamListAtom = "-1" Then
                                    ConditionFormat = ""
                                ElseIf CType(XLBook.Application.Version(), Integer) >= 12 Then
                                    ' Limit lookup on NodeInfo. It finds the fully stripped node
                                    ' name in column 3 from row 2 and returns an empty string when
                                    ' the node is missing or the limit cell is blank, otherwise
                                    ' the limit cell's value.
                                    ConditionFormat = ConditionFormat & "IF(ISERROR(MATCH(" & DynamicColumnOffsetFormula & ",'" & SheetListAtom & "'!" & RowChar & "2" & ColChar & "3:" & RowChar & "131072" & ColChar & "3,0)),""""," & _
                                        "IF(ISBLANK(INDEX('" & SheetListAtom & "'!" & RowChar & "2" & ColChar & ParamListAtom & ":" & RowChar & "131072" & ColChar & ParamListAtom & "," & _
                                        "MATCH(" & DynamicColumnOffsetFormula & ",'" & SheetListAtom & "'!" & RowChar & "2" & ColChar & "3:" & RowChar & "131072" & ColChar & "3,0)))," & Chr(34) & Chr(34) & "," & _
                                        "INDEX('" & SheetListAtom & "'!" & RowChar & "2" & ColChar & ParamListAtom & ":" & RowChar & "131072" & ColChar & ParamListAtom & "," & _
                                        "MATCH(" & DynamicColumnOffsetFormula & ",'" & SheetListAtom & "'!" & RowChar & "2" & ColChar & "3:" & RowChar & "131072" & ColChar & "3,0)))),"
                                Else
                                    ConditionFormat = ConditionFormat & "IF(ISERROR(MATCH(" & DynamicColumnOffsetFormula & ",'" & SheetListAtom & "'!" & RowChar & "2" & ColChar & "3:" & RowChar & "65536" & ColChar & "3,0)),""""," & _
                                        "IF(ISBLANK(INDEX('" & SheetListAtom & "'!" & RowChar & "2" & ColChar & ParamListAtom & ":" & RowChar & "65536" & ColChar & ParamListAtom & "," & _
                                        "MATCH(" & DynamicColumnOffsetFormula & ",'" & SheetListAtom & "'!" & RowChar & "2" & ColChar & "3:" & RowChar & "65536" & ColChar & "3,0)))," & Chr(34) & Chr(34) & "," & _
                                        "INDEX('" & SheetListAtom & "'!" & RowChar & "2" & ColChar & ParamListAtom & ":" & RowChar & "65536" & ColChar & ParamListAtom & "," & _
                                        "MATCH(" & DynamicColumnOffsetFormula & ",'" & SheetListAtom & "'!" & RowChar & "2" & ColChar & "3:" & RowChar & "65536" & ColChar & "3,0)))),"
                                End If
                            End If
                        Next z
                        ' The last character, the trailing comma of the final term, becomes the
                        ' closing bracket. "=(t1," gives "=(t1)" and "=MIN(t1,t2," gives
                        ' "=MIN(t1,t2)".
                        Mid(ConditionFormat, ConditionFormat.Length, 1) = ")"

                        Step1 = Format(Now, "hh:mm:ss") & ": Adding Simple Lookup Formula"
                        LogStream.WriteLine(Step1)
                        If tarpPreference.DebugTable Then MsgBox(Step1)
                        ' The formula is written only to the first data row in R1C1 form. Its
                        ' relative RC references let the FillDown further down point each row at
                        ' its own node cell.
                        .Cells(4 + DynColHeaderOffset, HeaderColAdjust + x + 1).FormulaR1C1 = ConditionFormat
                        .Cells(4 + DynColHeaderOffset, HeaderColAdjust + x + 1).numberformat = tarpTables(i).NumericFormat
                    End If

                    ' Writes a bracketed, small italic units caption in the row above the data for
                    ' columns not taken from NodeInfo and not matching the " - " pattern.
                    ' ParamName comes from the dataset's ConversionUnits table: row 1 for T, row 2
                    ' for the Q family, a row 2/row 3 ratio for Q", row 4 "or" row 3 for G, and
                    ' row 5 for C. Any other SourceParameter keeps the previous column's text.
                    If Not tarpTables(i).SourceSheets(x) = "NodeInfo" And Not tarpTables(i).SourceSheets(x) Like "* - *" Then
                        With tarpDataSets(tarpTables(i).SourceSheets(x))
                            Select Case tarpDataSets(tarpTables(i).SourceSheets(x)).SourceParameter
                                Case Is = "T"
                                    ParamName = .ConversionUnits(1, .ConvertParam1To)
                                Case Is = "Q", "QS", "QA", "QE", "QI", "QR"
                                    ParamName = .ConversionUnits(2, .ConvertParam1To)
                                Case Is = "Q" & Chr(34)
                                    ParamName = .ConversionUnits(2, .ConvertParam1To) & "/" & .ConversionUnits(3, .ConvertParam2To)
                                Case Is = "G"
                                    ParamName = .ConversionUnits(4, .ConvertParam1To) & " or " & .ConversionUnits(3, .ConvertParam2To)
                                Case Is = "C"
                                    ParamName = .ConversionUnits(5, .ConvertParam1To)
                            End Select
                        End With
                        .Cells(3 + DynColHeaderOffset, HeaderColAdjust + x + 1) = "[" & ParamName & "]"
                        .Cells(3 + DynColHeaderOffset, HeaderColAdjust + x + 1).font.italic = True
                        .Cells(3 + DynColHeaderOffset, HeaderColAdjust + x + 1).font.size = 8
                    End If

                    ' Existing conditional formats on the first data cell are removed before up to
                    ' three are added; they then spread down with the formulas.
                    .Cells(4 + DynColHeaderOffset, HeaderColAdjust + x + 1).FormatConditions.delete()

                    Dim ConditionExtract As String
                    Dim ConditionInfo As String
                    Dim ConditionOperator As XlFormatConditionOperator
                    Dim InInputOperator, InOutputOperator As String
                    Dim LookIndex As Byte

                    ' Each ConditionalN string is parsed as operator, key, "+" tolerance, "=" font
                    ' colour index, then ";" interior colour index. For example ">=Limit+0.5=3;6"
                    ' gives operator greater-or-equal, key "Limit", tolerance "0.5", font index 3
                    ' and interior index 6. A string without ";", "=" or "+" makes Substring fail
                    ' and ends in Errhandler.
                    For LookIndex = 1 To 3
                        Select Case LookIndex
                            Case Is = 1
                                ConditionExtract = tarpTables(i).Conditional1(x)
                            Case Is = 2
                                ConditionExtract = tarpTables(i).Conditional2(x)
                            Case Is = 3
                                ConditionExtract = tarpTables(i).Conditional3(x)
                        End Select
                        If Not ConditionExtract = "" Then
                            Step1 = Format(Now, "hh:mm:ss") & ": Defining Conditional Formatting " & LookIndex & " for Column " & x
                            LogStream.WriteLine(Step1)
                            If tarpPreference.DebugTable Then MsgBox(Step1)
                            ' Two-character operators are tested before one-character ones so ">="
                            ' is not read as ">" followed by "=Limit...".
                            If ConditionExtract.Substring(0, 2) = ">=" Then
                                ConditionOperator = Excel.XlFormatConditionOperator.xlGreaterEqual
                                ConditionExtract = ConditionExtract.Substring(2)
                            ElseIf ConditionExtract.Substring(0, 2) = "<=" Then
                                ConditionOperator = Excel.XlFormatConditionOperator.xlLessEqual
                                ConditionExtract = ConditionExtract.Substring(2)
                            ElseIf ConditionExtract.Substring(0, 1) = ">" Then
                                ConditionOperator = Excel.XlFormatConditionOperator.xlGreater
                                ConditionExtract = ConditionExtract.Substring(1)
                            ElseIf ConditionExtract.Substring(0, 1) = "<" Then
                                ConditionOperator = Excel.XlFormatConditionOperator.xlLess
                                ConditionExtract = ConditionExtract.Substring(1)
                            End If
                            ConditionInfo = ConditionExtract.Substring(ConditionExtract.IndexOf(";") + 1)
                            ConditionExtract = ConditionExtract.Substring(0, ConditionExtract.IndexOf(";"))
                            InOutputOperator = ConditionExtract.Substring(ConditionExtract.IndexOf("=") + 1)
                            ConditionExtract = ConditionExtract.Substring(0, ConditionExtract.IndexOf("="))
                            InInputOperator = ConditionExtract.Substring(ConditionExtract.IndexOf("+") + 1)
                            ConditionExtract = ConditionExtract.Substring(0, ConditionExtract.IndexOf("+"))
                            ' A non-numeric tolerance is treated as 0. A non-zero tolerance
                            ' switches the rule to a between test around the threshold.
                            If Not Common.IsNumericPlus(InInputOperator) Then
                                InInputOperator = "0"
                            ElseIf Not CType(InInputOperator, Single) = 0 Then
                                ConditionOperator = Excel.XlFormatConditionOperator.xlBetween
                            End If

                            ' The threshold formula finds the key text in this table's parameter
                            ' header row and reads the cell in that matched column on the current
                            ' row through an R1C1 INDIRECT. The sign of the first conditional
                            ' picks the sentinel: a missing key or a blank threshold cell yields
                            ' 999999 after ">" and -999999 otherwise, so an ordinary value does
                            ' not meet the test.
                            ConditionFormat = "=IF(ISERROR(MATCH(" & Chr(34) & ConditionExtract & Chr(34) & ",$"
                            If tarpTables(i).SheetsOnTop Then
                                ConditionFormat = ConditionFormat & (2 + DynColHeaderOffset).ToString & ":$" & (2 + DynColHeaderOffset).ToString & ",0)),"
                            Else
                                ConditionFormat = ConditionFormat & (1 + DynColHeaderOffset).ToString & ":$" & (1 + DynColHeaderOffset).ToString & ",0)),"
                            End If
                            ConditionFormat = ConditionFormat & IIf(tarpTables(i).Conditional1(x).Substring(0, 1) = ">", "999999,", "-999999,")

                            ConditionFormat = ConditionFormat & "IF(INDIRECT(" & Chr(34) & RowChar & ColChar & Chr(34) & " & " & "MATCH(" & Chr(34) & ConditionExtract & Chr(34) & ",$"
                            If tarpTables(i).SheetsOnTop Then
                                ConditionFormat = ConditionFormat & (2 + DynColHeaderOffset).ToString & ":$" & (2 + DynColHeaderOffset).ToString & ",0),FALSE)="""","
                            Else
                                ConditionFormat = ConditionFormat & (1 + DynColHeaderOffset).ToString & ":$" & (1 + DynColHeaderOffset).ToString & ",0),FALSE)="""","
                            End If

                            ConditionFormat = ConditionFormat & IIf(tarpTables(i).Conditional1(x).Substring(0, 1) = ">", "999999,", "-999999,")

                            ConditionFormat = ConditionFormat & "INDIRECT(" & Chr(34) & RowChar & ColChar & Chr(34) & " & " & "MATCH(" & Chr(34) & ConditionExtract & Chr(34) & ",$"
                            If tarpTables(i).SheetsOnTop Then
                                ConditionFormat = ConditionFormat & (2 + DynColHeaderOffset).ToString & ":$" & (2 + DynColHeaderOffset).ToString & ",0),FALSE)))"
                            Else
                                ConditionFormat = ConditionFormat & (1 + DynColHeaderOffset).ToString & ":$" & (1 + DynColHeaderOffset).ToString & ",0),FALSE)))"
                            End If

                            Step1 = Format(Now, "hh:mm:ss") & ": Assigning Conditional Formatting Formulas"
                            LogStream.WriteLine(Step1)
                            If tarpPreference.DebugTable Then MsgBox(Step1)
                            ' With a tolerance, the bounds are the threshold minus and plus that
                            ' amount. A threshold of 10 with tolerance 0.5 colours values from 9.5
                            ' to 10.5.
                            If ConditionOperator = Excel.XlFormatConditionOperator.xlBetween Then
                                .Cells(4 + DynColHeaderOffset, HeaderColAdjust + x + 1).FormatConditions.Add(Excel.XlFormatConditionType.xlCellValue, _
                                                                ConditionOperator, ConditionFormat & "-" & InInputOperator, ConditionFormat & "+" & InInputOperator)
                            Else
                                .Cells(4 + DynColHeaderOffset, HeaderColAdjust + x + 1).FormatConditions.Add(Excel.XlFormatConditionType.xlCellValue, _
                                                                ConditionOperator, ConditionFormat)
                            End If

                            Step1 = Format(Now, "hh:mm:ss") & ": Assigning Conditional Formatting Formats"
                            LogStream.WriteLine(Step1)
                            If tarpPreference.DebugTable Then MsgBox(Step1)
                            ' Colours are applied as Excel colour indexes taken from the parsed
                            ' text, and bold follows the table's ConditionalsAreBold setting.
                            With .Cells(4 + DynColHeaderOffset, HeaderColAdjust + x + 1).FormatConditions(LookIndex)
                                .interior.colorindex = Int(ConditionInfo)
                                .font.bold = tarpTables(i).ConditionalsAreBold
                                .font.colorindex = Int(InOutputOperator)
                            End With
                        End If
                    Next LookIndex

                    Step1 = Format(Now, "hh:mm:ss") & ": Filling Formulas.."
                    LogStream.WriteLine(Step1)
                    If tarpPreference.DebugTable Then MsgBox(Step1)
                    ' Copies the first data row's formula, number format and conditional formats
                    ' down over all printed nodes. With offset 0 and 5 nodes, the range is rows 4
                    ' to 8 of this column.
                    If UniqueMMA > 1 Then .Range(ColumnFirst & (4 + DynColHeaderOffset).ToString & ":" & ColumnFirst & (3 + DynColHeaderOffset + UniqueMMA).ToString).FillDown()
                Next x

                Step1 = Format(Now, "hh:mm:ss") & ": Adding Table Headers"
                LogStream.WriteLine(Step1)
                If tarpPreference.DebugTable Then MsgBox(Step1)
                ' The label cells mirror the SheetsOnTop order used for the parameter columns.
                If tarpTables(i).SheetsOnTop Then
                    .Cells(1 + DynColHeaderOffset, HeaderColAdjust + 1).value2 = "Sheet: "
                    .Cells(2 + DynColHeaderOffset, HeaderColAdjust + 1).value2 = "Parameter: "
                Else
                    .Cells(1 + DynColHeaderOffset, HeaderColAdjust + 1).value2 = "Parameter: "
                    .Cells(2 + DynColHeaderOffset, HeaderColAdjust + 1).value2 = "Sheet: "
                End If

                .Cells(1 + DynColHeaderOffset, HeaderColAdjust + 1).font.italic = True
                .Cells(1 + DynColHeaderOffset, HeaderColAdjust + 1).HorizontalAlignment = xlHAlign.xlHAlignRight

                .Cells(2 + DynColHeaderOffset, HeaderColAdjust + 1).font.italic = True
                .Cells(2 + DynColHeaderOffset, HeaderColAdjust + 1).HorizontalAlignment = xlHAlign.xlHAlignRight

                .Cells(3 + DynColHeaderOffset, HeaderColAdjust + 1).value2 = "Node/Group"
                .Cells(3 + DynColHeaderOffset, HeaderColAdjust + 1).HorizontalAlignment = Excel.XlHAlign.xlHAlignCenter

                If HeaderColAdjust = 1 Then
                    .Cells(3 + DynColHeaderOffset, HeaderColAdjust).value2 = "Description"
                    .Cells(3 + DynColHeaderOffset, HeaderColAdjust).HorizontalAlignment = Excel.XlHAlign.xlHAlignCenter
                End If

                ' On a dynamic table, the node column's rows 1 and 2 label the dropdown rows above
                ' the shifted headers.
                If IsDynamic Then
                    .Cells(1, HeaderColAdjust + 1).value2 = "DynamicSheet"
                    .Cells(2, HeaderColAdjust + 1).value2 = "DynamicParameter"
                    .Cells(1, HeaderColAdjust + 1).HorizontalAlignment = xlHAlign.xlHAlignRight
                    .Cells(2, HeaderColAdjust + 1).HorizontalAlignment = xlHAlign.xlHAlignRight
                End If

                Step1 = Format(Now, "hh:mm:ss") & ": Merging Header Cells"
                LogStream.WriteLine(Step1)
                If tarpPreference.DebugTable Then MsgBox(Step1)
                ' RangeStart marks the first column of the current run of adjacent parameter
                ' columns. Borders are drawn around the run so far, and a column whose header text
                ' matches the run's first column is cleared and merged into it. Without
                ' descriptions, with B1 and C1 both "S1" and D1 "S2", x = 2 clears C1 and merges
                ' B1:C1, and x = 3 starts a new run at D.
                RangeStart = 2 + HeaderColAdjust
                For x = 1 To tarpTables(i).Parameters.GetUpperBound(0)
                    If tarpTables(i).FormatBorders Then 'Group Together Like Parameters
                        Step1 = Format(Now, "hh:mm:ss") & ": Formatting Borders Col:" & x
                        LogStream.WriteLine(Step1)
                        If tarpPreference.DebugTable Then MsgBox(Step1)
                        With .Range(.Cells(1 + DynColHeaderOffset, RangeStart).Address & ":" & .Cells(1 + DynColHeaderOffset, 1 + HeaderColAdjust + x).Address)
                            .Borders(XlBordersIndex.xlEdgeTop).Weight = XlBorderWeight.xlMedium
                            .Borders(XlBordersIndex.xlEdgeBottom).Weight = XlBorderWeight.xlMedium
                            .Borders(XlBordersIndex.xlEdgeLeft).Weight = XlBorderWeight.xlMedium
                            .Borders(XlBordersIndex.xlEdgeRight).Weight = XlBorderWeight.xlMedium
                        End With
                        ' Box from the second header row down to the last data row of the run,
                        ' with thin lines between rows and, once the run spans several columns,
                        ' between columns.
                        With .Range(.Cells(2 + DynColHeaderOffset, RangeStart).Address & ":" & .Cells(3 + DynColHeaderOffset + UniqueMMA, 1 + HeaderColAdjust + x).Address)
                            .Borders(XlBordersIndex.xlEdgeTop).Weight = XlBorderWeight.xlMedium
                            .Borders(XlBordersIndex.xlEdgeBottom).Weight = XlBorderWeight.xlMedium
                            .Borders(XlBordersIndex.xlEdgeLeft).Weight = XlBorderWeight.xlMedium
                            .Borders(XlBordersIndex.xlEdgeRight).Weight = XlBorderWeight.xlMedium
                        End With
                        .Range(.Cells(2 + DynColHeaderOffset, RangeStart).Address & ":" & .Cells(3 + DynColHeaderOffset + UniqueMMA, 1 + HeaderColAdjust + x).Address). _
                                                                                                                Borders(XlBordersIndex.xlInsideHorizontal).Weight = XlBorderWeight.xlThin
                        If Not RangeStart = 1 + HeaderColAdjust + x Then
                            .Range(.Cells(2 + DynColHeaderOffset, RangeStart).Address & ":" & .Cells(3 + DynColHeaderOffset + UniqueMMA, 1 + HeaderColAdjust + x).Address). _
                                                                                                            Borders(XlBordersIndex.xlInsideVertical).Weight = XlBorderWeight.xlThin
                        End If
                        ' In a dynamic table, a column that has a sheet dropdown is also boxed on
                        ' its own from the shifted header row to the last data row.
                        If DynColHeaderOffset = 3 And .Cells(1, 1 + HeaderColAdjust + x).text <> "" Then
                            With .Range(.Cells(1 + DynColHeaderOffset, 1 + HeaderColAdjust + x).Address & ":" & .Cells(3 + DynColHeaderOffset + UniqueMMA, 1 + HeaderColAdjust + x).Address)
                                .Borders(XlBordersIndex.xlEdgeTop).Weight = XlBorderWeight.xlMedium
                                .Borders(XlBordersIndex.xlEdgeBottom).Weight = XlBorderWeight.xlMedium
                                .Borders(XlBordersIndex.xlEdgeLeft).Weight = XlBorderWeight.xlMedium
                                .Borders(XlBordersIndex.xlEdgeRight).Weight = XlBorderWeight.xlMedium
                            End With
                        End If
                    End If
                    ' Merging compares row 4 in dynamic tables (for columns without a dropdown)
                    ' and row 1 in plain tables. A dropdown column starts the next run one column
                    ' further on; any other mismatch starts the run at the current column.
                    If DynColHeaderOffset = 3 AndAlso _
                        .Cells(1, 1 + HeaderColAdjust + x).text = "" AndAlso _
                        .Cells(4, RangeStart).text = .Cells(4, 2 + x).text Then
                        If Not RangeStart = HeaderColAdjust + x + 1 Then .Range(.Cells(4, 1 + HeaderColAdjust + x).address).ClearContents()
                        .Range(.Cells(4, RangeStart).address & ":" & .Cells(4, 1 + HeaderColAdjust + x).address).MergeCells = True
                    ElseIf DynColHeaderOffset = 0 AndAlso (.Cells(1, RangeStart).text = .Cells(1, 1 + HeaderColAdjust + x).text) Then
                        If Not RangeStart = HeaderColAdjust + x + 1 Then .Range(.Cells(1, 1 + HeaderColAdjust + x).address).ClearContents()
                        .Range(.Cells(1, RangeStart).address & ":" & .Cells(1, 1 + HeaderColAdjust + x).address).MergeCells = True
                    ElseIf DynColHeaderOffset = 3 AndAlso .Cells(1, 1 + HeaderColAdjust + x).text <> "" Then
                        RangeStart = 2 + HeaderColAdjust + x
                    Else
                        RangeStart = 1 + HeaderColAdjust + x
                    End If
                Next x
                ' Outlines the Node/Description header cells and the node block, with thin lines
                ' between node rows and a medium line between description and node columns. It
                ' then outlines the whole header row across every parameter column.
                If tarpTables(i).FormatBorders Then
                    With .Range(.Cells(3 + DynColHeaderOffset, 1).Address & ":" & .Cells(3 + DynColHeaderOffset, 1 + HeaderColAdjust).Address)
                        .Borders(XlBordersIndex.xlEdgeTop).Weight = XlBorderWeight.xlMedium
                        .Borders(XlBordersIndex.xlEdgeBottom).Weight = XlBorderWeight.xlMedium
                        .Borders(XlBordersIndex.xlEdgeLeft).Weight = XlBorderWeight.xlMedium
                        .Borders(XlBordersIndex.xlEdgeRight).Weight = XlBorderWeight.xlMedium
                    End With
                    With .Range(.Cells(3 + DynColHeaderOffset, 1).Address & ":" & .Cells(3 + DynColHeaderOffset, 1 + HeaderColAdjust).Address)
                        .Borders(XlBordersIndex.xlEdgeTop).Weight = XlBorderWeight.xlMedium
                        .Borders(XlBordersIndex.xlEdgeBottom).Weight = XlBorderWeight.xlMedium
                        .Borders(XlBordersIndex.xlEdgeLeft).Weight = XlBorderWeight.xlMedium
                        .Borders(XlBordersIndex.xlEdgeRight).Weight = XlBorderWeight.xlMedium
                    End With
                    If HeaderColAdjust = 1 Then
                        .Range(.Cells(3 + DynColHeaderOffset, 1).address & ":" & _
                               .Cells(3 + DynColHeaderOffset, 1 + HeaderColAdjust).address).Borders(XlBordersIndex.xlInsideVertical).Weight = XlBorderWeight.xlMedium
                    End If
                    With .Range(.Cells(4 + DynColHeaderOffset, 1).Address & ":" & .Cells(3 + DynColHeaderOffset + UniqueMMA, 1 + HeaderColAdjust).Address)
                        .Borders(XlBordersIndex.xlEdgeTop).Weight = XlBorderWeight.xlMedium
                        .Borders(XlBordersIndex.xlEdgeBottom).Weight = XlBorderWeight.xlMedium
                        .Borders(XlBordersIndex.xlEdgeLeft).Weight = XlBorderWeight.xlMedium
                        .Borders(XlBordersIndex.xlEdgeRight).Weight = XlBorderWeight.xlMedium
                    End With
                    .Range(.Cells(4 + DynColHeaderOffset, 1).Address & ":" & .Cells(3 + DynColHeaderOffset + UniqueMMA, 1 + HeaderColAdjust).Address). _
                                                                                                            Borders(XlBordersIndex.xlInsideHorizontal).Weight = XlBorderWeight.xlThin
                    If HeaderColAdjust = 1 Then
                        .Range(.Cells(4 + DynColHeaderOffset, 1).Address & ":" & .Cells(3 + DynColHeaderOffset + UniqueMMA, 1 + HeaderColAdjust).Address). _
                                                                                                            Borders(XlBordersIndex.xlInsideVertical).Weight = XlBorderWeight.xlMedium
                    End If
                    With .Range(.Cells(3 + DynColHeaderOffset, 1).Address & ":" & .Cells(3 + DynColHeaderOffset, 1 + HeaderColAdjust + tarpTables(i).Parameters.GetUpperBound(0)).Address)
                        .Borders(XlBordersIndex.xlEdgeTop).Weight = XlBorderWeight.xlMedium
                        .Borders(XlBordersIndex.xlEdgeBottom).Weight = XlBorderWeight.xlMedium
                        .Borders(XlBordersIndex.xlEdgeLeft).Weight = XlBorderWeight.xlMedium
                        .Borders(XlBordersIndex.xlEdgeRight).Weight = XlBorderWeight.xlMedium
                    End With
                End If

                Step1 = Format(Now, "hh:mm:ss") & ": Setting Print Properties"
                LogStream.WriteLine(Step1)
                If tarpPreference.DebugTable Then MsgBox(Step1)
                ' Page margins are in points, so 18 is a quarter inch and 36 half an inch. Rows 4
                ' and 5 repeat on each printed page when RepeatHeaders is set, and the table's
                ' sheet name becomes the centred page header.
                With XLSheet.PageSetup
                    .LeftMargin = 18
                    .RightMargin = 18
                    .TopMargin = 36
                    .BottomMargin = 18
                    .HeaderMargin = 18
                    .FooterMargin = 36
                    .CenterHorizontally = False
                    .CenterVertically = False
                    If tarpTables(i).RepeatHeaders Then .PrintTitleRows = "$4:$5"
                    .CenterHeader = tarpTables(i).SheetName
                End With
                ' All used columns are re-fitted after the formulas exist, so widths reflect the
                ' calculated results.
                XLSheet.Columns("A:IV").EntireColumn.AutoFit()
                ' Type headings are shown as merged, rotated labels in a new far-left column.
                ' rowStart advances only for printed nodes, so it tracks the sheet row of the next
                ' node. Each later heading, and the end of the list, closes the block from
                ' originalRowStart to rowStart-1. Nodes before the first heading receive no label.
                If tarpTables(i).GroupSubHeadingsAtLeft Then
                    Dim originalRowStart = 3 + DynColHeaderOffset + 1
                    Dim rowStart = originalRowStart
                    Dim currentType = ""
                    For x = 1 To tarpTables(i).NodeNos.GetUpperBound(0)
                        If tarpTables(i).NodeNos(x) Like "[-][-][-] * [-][-][-]" Then
                            'So far, this line is a type line
                            If currentType = "" Then
                                'This is the first type line found.  Insert a blank column to the far left
                                .Columns("A:A").Insert(Shift:=Excel.XlInsertShiftDirection.xlShiftToRight)
                            Else
                                'A new type has been found, format and label the merged cell beside this type's collection of Node/Groups
                                Dim TypeCell As Excel.Range = .Range("A" & CStr(originalRowStart) & ":A" & CStr(rowStart - 1))
                                TypeCell.HorizontalAlignment = Excel.XlHAlign.xlHAlignCenter
                                TypeCell.VerticalAlignment = Excel.XlVAlign.xlVAlignCenter
                                TypeCell.WrapText = False
                                TypeCell.Orientation = 90
                                TypeCell.MergeCells = True
                                With TypeCell.Font
                                    .Name = "Arial"
                                    .FontStyle = "Regular"
                                    .Size = 10
                                    .Bold = True
                                End With
                                If tarpTables(i).FormatBorders Then
                                    TypeCell.Borders(XlBordersIndex.xlEdgeTop).Weight = XlBorderWeight.xlMedium
                                    TypeCell.Borders(XlBordersIndex.xlEdgeBottom).Weight = XlBorderWeight.xlMedium
                                    TypeCell.Borders(XlBordersIndex.xlEdgeLeft).Weight = XlBorderWeight.xlMedium
                                    TypeCell.Borders(XlBordersIndex.xlEdgeRight).Weight = XlBorderWeight.xlMedium
                                    ' A medium bottom border is drawn across the full table width
                                    ' under the last row of the closed block.
                                    XLSheet.Range("A" & CStr(rowStart - 1) & ":" & XLSheet.Cells(rowStart - 1, 2 + HeaderColAdjust + tarpTables(i).Parameters.GetUpperBound(0)).Address).Borders(XlBordersIndex.xlEdgeBottom).Weight = XlBorderWeight.xlMedium
                                End If
                                ' The label drops the dashes and surrounding spaces: "--- Pumps
                                ' ---" has length 13, so Substring(4, 5) gives "Pumps".
                                TypeCell.Value2 = currentType.Substring(4, currentType.Length - 8).Trim
                            End If
                            currentType = tarpTables(i).NodeNos(x)
                            originalRowStart = rowStart
                        Else
                            rowStart += 1
                        End If
                    Next x
                    ' The final block has no following heading to close it, so it is formatted
                    ' here once the loop ends.
                    If Not currentType = "" Then 'Force formatting of last item
                        Dim TypeCell As Excel.Range = .Range("A" & CStr(originalRowStart) & ":A" & CStr(rowStart - 1))
                        TypeCell.HorizontalAlignment = Excel.XlHAlign.xlHAlignCenter
                        TypeCell.VerticalAlignment = Excel.XlVAlign.xlVAlignCenter
                        TypeCell.WrapText = False
                        TypeCell.Orientation = 90
                        TypeCell.MergeCells = True
                        With TypeCell.Font
                            .Name = "Arial"
                            .FontStyle = "Regular"
                            .Size = 10
                            .Bold = True
                        End With
                        If tarpTables(i).FormatBorders Then
                            TypeCell.Borders(XlBordersIndex.xlEdgeTop).Weight = XlBorderWeight.xlMedium
                            TypeCell.Borders(XlBordersIndex.xlEdgeBottom).Weight = XlBorderWeight.xlMedium
                            TypeCell.Borders(XlBordersIndex.xlEdgeLeft).Weight = XlBorderWeight.xlMedium
                            TypeCell.Borders(XlBordersIndex.xlEdgeRight).Weight = XlBorderWeight.xlMedium
                        End If
                        TypeCell.Value2 = currentType.Substring(4, currentType.Length - 8).Trim
                        .Columns("A:A").autofit()
                    End If
                Else
                    ' Type headings become merged, bold, centred rows inside the table instead. x
                    ' counts every entry, headings included, so row 3 + offset + x is exactly
                    ' where entry x belongs once earlier headings have inserted their rows. For
                    ' "--- A ---" then "N1", N1 starts on row 4; the heading inserts at row 4 and
                    ' N1 moves to row 5, the row x = 2 expects.
                    For x = 1 To tarpTables(i).NodeNos.GetUpperBound(0)
                        If tarpTables(i).NodeNos(x) Like "[-][-][-] * [-][-][-]" Then
                            'So far, this line is a type line
                            .Rows(3 + DynColHeaderOffset + x & ":" & 3 + DynColHeaderOffset + x).insert(Excel.XlInsertShiftDirection.xlShiftDown) 'Insert a row above this ordinal to hold the type
                            .Range(.Cells(3 + DynColHeaderOffset + x, 1).address & ":" & .Cells(3 + DynColHeaderOffset + x, 1 + HeaderColAdjust + tarpTables(i).Parameters.GetUpperBound(0)).address).MergeCells = True
                            .Cells(3 + DynColHeaderOffset + x, 1).value2 = tarpTables(i).NodeNos(x).Substring(4, tarpTables(i).NodeNos(x).Length - 8).Trim
                            .Cells(3 + DynColHeaderOffset + x, 1).font.bold = True
                            With .Range(.Cells(3 + DynColHeaderOffset + x, 1).address & ":" & .Cells(3 + DynColHeaderOffset + x, 1 + HeaderColAdjust + tarpTables(i).Parameters.GetUpperBound(0)).address)
                                If tarpTables(i).FormatBorders Then
                                    .Borders(XlBordersIndex.xlEdgeTop).Weight = XlBorderWeight.xlMedium
                                    .Borders(XlBordersIndex.xlEdgeBottom).Weight = XlBorderWeight.xlMedium
                                    .Borders(XlBordersIndex.xlEdgeLeft).Weight = XlBorderWeight.xlMedium
                                    .Borders(XlBordersIndex.xlEdgeRight).Weight = XlBorderWeight.xlMedium
                                End If
                                .HorizontalAlignment = Excel.XlHAlign.xlHAlignCenter
                            End With
                        End If
                    Next x
                End If
            End With
        Next i
        ' Reached after every table is written, and also after a cancel, which leaves the table
        ' loop early.
        Step1 = Format(Now, "hh:mm:ss") & ": All Tables Created"
        LogStream.WriteLine(Step1)
        If tarpPreference.DebugTable Then MsgBox(Step1)
        If FormOutput = True Then Progress.Visible = False
        ' Exit Sub keeps the normal path from running into the error handler.
        Exit Sub

' Reports the last Step1 checkpoint, the table at index i, and the error text with Err.Erl, both
' in a message box and in the log. ErrorEncountered is set for the caller, and the routine returns
' without rethrowing, leaving any partly built sheet in the workbook.
Errhandler:
        Dim display As String = "Error in tarpSession.CreateXLTables" & vbNewLine & _
                                "Last known checkpoint was " & Step1 & vbNewLine & _
                                " on Table " & tarpTables(i).SheetName & vbNewLine & _
                         Err.Description & vbNewLine & "at line number " & Err.Erl
        MsgBox(display)
        LogStream.WriteLine("Error in tarpSession.CreateXLTables" & vbNewLine & _
                                "Last known checkpoint was " & Step1 & vbNewLine & _
                                " on Table " & tarpTables(i).SheetName & vbNewLine & _
                                Err.Description & vbNewLine & "at line number " & Err.Erl)
        ErrorEncountered = True
        If FormOutput = True Then Progress.Visible = False
    End Sub

#End Region


End Class
