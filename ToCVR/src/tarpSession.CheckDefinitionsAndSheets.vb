Partial Public Class tarpSession
    Inherits Control

    ''' <summary>
    ''' Returns "FATAL: " and the first definition CreateWorkbook cannot run with (also logged and
    ''' shown), or "" when data sets, the sheets that other objects read, and their units agree.
    ''' </summary>
    Public Function CheckDefinitions() As String
        Dim Fso As New Common.FSO2
        Dim i, x As Integer
        Dim S As String
        Dim Sheets() As String
        Dim Result As String = ""
        For i = 0 To tarpDataSets.Count - 1
            With tarpDataSets(i)
                ' TARP data sets are made from backloads during the run.
                If .SourceFormat = "TARP" Or Result <> "" Then Continue For
                ' A blank or whitespace-only path is reported before the file system is asked, so
                ' FileExists never receives an empty name.
                If Trim(.SourceFile) = "" OrElse Not Fso.FileExists(.SourceFile) Then
                    ' Result holds only the first problem found; once it is set, every later check
                    ' is skipped, so data sets are checked first, then plots, strip charts, tables
                    ' and graphical tables.
                    Result = "DataSet " & .SheetName & ": file '" & .SourceFile & "' not found"
                ElseIf Trim(.SourceFormat) = "" Or Trim(.SourceParameter) = "" Then
                    Result = "DataSet " & .SheetName & " has no format or parameter"
                ElseIf {.ConvertTimeFrom, .ConvertTimeTo, .ConvertParam1From, .ConvertParam1To}.Any(Function(u) u < 0 Or u > 10) Then
                    ' Reached when any of the four unit codes lies outside 0 to 10, e.g.
                    ' ConvertParam1To = 11 or ConvertTimeFrom = -1.
                    Result = "DataSet " & .SheetName & " has unknown units"
                End If
            End With
        Next
        For i = 0 To tarpPlots.Count - 1
            ' Plots and strip charts skip SeriesData(0) and pass SameUnits False, so their sheets
            ' must exist but may mix parameters and units.
            If Result = "" Then Result = SheetProblem("Plot " & tarpPlots(i).SheetName, tarpPlots(i).SeriesData.Skip(1).Select(Function(P) P.SourceSheetName), False)
        Next
        For i = 0 To tarpStripCharts.Count - 1
            If Result = "" Then Result = SheetProblem("StripChart " & tarpStripCharts(i).SheetName, tarpStripCharts(i).SeriesData.Skip(1).Select(Function(P) P.SourceSheetName), False)
        Next
        ' Table columns read "Min(a;b)", "Max(a;b)", "a-b" (difference parameter) or one sheet.
        For i = 0 To tarpTables.Count - 1
            ' Columns start at index 1, skipping SourceSheets(0). Parameters(x) for the same
            ' column decides whether a plain name is a difference.
            For x = 1 To tarpTables(i).SourceSheets.GetUpperBound(0)
                S = tarpTables(i).SourceSheets(x)
                If S Like "Min(*)" Or S Like "Max(*)" Then
                    ' Substring(4, Length - 5) drops "Min(" or "Max(" and the closing bracket:
                    ' "Min(A;B)" has length 8, so Substring(4, 3) gives "A;B", which splits into A
                    ' and B.
                    Sheets = S.Substring(4, S.Length - 5).Split(";"c)
                Else
                    ' The hyphen test is made on the column's parameter, not on the sheet text, so
                    ' "A-B" splits into A and B only for a difference column; otherwise the whole
                    ' text is one sheet name.
                    Sheets = If(tarpTables(i).Parameters(x).IndexOf("-") <> -1, S.Split("-"c), {S})
                End If
                ' NodeInfo is filled by CreateNodeInfoSheet, not looked up in tarpDataSets, so it
                ' is filtered out. Tables pass SameUnits True, so every sheet of one column must
                ' share parameter and target unit.
                If Result = "" Then Result = SheetProblem("Table " & tarpTables(i).SheetName, Sheets.Where(Function(N) Trim(N) <> "NodeInfo"), True)
            Next
        Next
        For i = 0 To tarpGraphicalTables.Count - 1
            With tarpGraphicalTables(i)
                ' Min and max sheets are checked as one list, with element 0 of each dropped, so
                ' all of them are compared with the first remaining min sheet.
                If Result = "" Then Result = SheetProblem("GraphicalTable " & .SheetName, .MinSheets.Skip(1).Concat(.MaxSheets.Skip(1)), True)
            End With
        Next
        If Result = "" Then Return ""
        ' The message is logged and shown in a modal box, then returned with the same prefix so
        ' callers can test for "FATAL: ".
        Log("FATAL: " & Result)
        MsgBox("FATAL: " & Result)
        Return "FATAL: " & Result
    End Function

    ' Why Owner cannot read Sheets (one is no data set, or SameUnits fails), or "".
    Private Shared Function SheetProblem(ByVal Owner As String, ByVal Sheets As IEnumerable(Of String), ByVal SameUnits As Boolean) As String
        ' First is the first data set found, and each later one is compared with it rather than
        ' with its neighbour.
        Dim Ds, First As tarpDataSetCollection.tarpDataSet
        First = Nothing
        For Each Name As String In Sheets
            ' The name is trimmed for the lookup, but the message quotes it as given.
            Ds = tarpDataSets(Trim(Name))
            If IsNothing(Ds) Then Return Owner & ": DataSet '" & Name & "' not found"
            If IsNothing(First) Then First = Ds
            ' Units agree when SourceParameter and ConvertParam1To both match. Two "T" sets
            ' converted to different target units fail, while two with different source units
            ' (ConvertParam1From) but the same target pass.
            If SameUnits And (Ds.SourceParameter <> First.SourceParameter Or Ds.ConvertParam1To <> First.ConvertParam1To) Then Return Owner & ": units of " & First.SheetName & " and " & Ds.SheetName & " differ"
        Next
        ' An empty Sheets sequence also gives "".
        Return ""
    End Function

    ''' <summary>
    ''' Fills sheet NodeInfo (added when missing) with a header and a row per model node: comment,
    ''' description file entry, name (column C, which tables match), submodel, number and values.
    ''' </summary>
    Public Sub CreateNodeInfoSheet(ByRef XLBook As Excel.Workbook, ByVal ThermModel As ThermalModel, Optional ByVal FormOutput As Boolean = False, Optional ByRef Status As StatusBar = Nothing, Optional ByRef Progress As ProgressBar = Nothing)
        ' An existing NodeInfo sheet, matched regardless of case, is reused and its cells
        ' overwritten; rows below the last node written keep whatever they held.
        Dim XLSheet As Excel.Worksheet = FindSheet(XLBook, "NodeInfo")
        Dim i, c, d As Integer
        Dim Node As String
        ' Row starts as the header and is written on pass i = 0. Later passes replace it with node
        ' data in the same column order.
        Dim Row() As Object = {"Description", "User Description", "Node", "Submodel", "Node No", "Type", "Temperature", "Capacitance"}
        Log("Creating NodeInfo Sheet")
        If IsNothing(XLSheet) Then
            XLSheet = XLBook.Worksheets.Add()
            XLSheet.Name = "NodeInfo"
        End If
        ' Status must be supplied whenever FormOutput is True.
        If FormOutput Then Status.Panels(0).Text = "Creating NodeInfo Sheet"
        ' With no model the loop runs once and writes only the header. Otherwise pass i writes
        ' node i - 1 to sheet row i + 1, so node 0 lands on row 2.
        For i = 0 To If(IsNothing(ThermModel), 0, ThermModel.tmmNodes.Count)
            If i > 0 Then
                With ThermModel.tmmNodes(i - 1)
                    ' NodeID is submodel (with its dot) and number, as ReadModel builds it.
                    Node = If(String.IsNullOrEmpty(.NodeID), .Submodel & .NodeNo, .NodeID)
                    ' d stays -1 when no description list is loaded or the node is not in it,
                    ' leaving column B empty.
                    d = -1
                    ' Binary search requires DescriptionNodes to be sorted, or present nodes can
                    ' be missed.
                    If Not IsNothing(AdditionalFiles) AndAlso Not IsNothing(AdditionalFiles.DescriptionNodes) Then d = Common.BinarySearch(Node, AdditionalFiles.DescriptionNodes, 0, -1, 0)
                    Row = {.TrailingComment, If(d = -1, "", AdditionalFiles.DescriptionValues(d)), Node, .Submodel, .NodeNo, .NodeType, .TempValue, .CapValue}
                End With
            End If
            For c = 0 To Row.GetUpperBound(0)
                ' Cells are written one at a time, one interop call per cell.
                XLSheet.Cells(i + 1, c + 1).Value = Row(c)
            Next
        Next
    End Sub

    ''' <summary>
    ''' Calculates the groups and parameters of data set DataSetIndex (LocalGroups, else tarpGroups)
    ''' and writes them after its nodes, where CreateXLPlots reads them: name in column
    ''' LeftColumnCount + 1 (groups also in the column of their level), output times from
    ''' LeftColumnCount + 2; rows and columns swap when transposed.
    ''' </summary>
    Public Shared Sub CreateGroupsOnDataSetSheets(ByRef XLBook As Excel.Workbook, ByVal DataSetIndex As Integer, Optional ByVal ColumnNumberHeadersIncluded As Boolean = False, Optional ByVal FormOutput As Boolean = False, Optional ByRef Status As StatusBar = Nothing, Optional ByRef Progress As ProgressBar = Nothing, Optional ByVal LeftColumnCount As Integer = 3)
        Dim XLSheet As Excel.Worksheet
        Dim Part, g, t, Pos, Entity As Integer
        Dim Names() As String
        Dim Data(,) As Single
        ' Without a workbook nothing is calculated or written.
        If IsNothing(XLBook) Then Exit Sub
        With tarpDataSets(DataSetIndex)
            ' A data set without groups of its own takes a Clone of tarpGroups. If that is empty
            ' too, or its sheet is missing, the next line exits.
            If IsNothing(.LocalGroups) OrElse .LocalGroups.Count = 0 Then .LocalGroups = tarpGroups.Clone
            XLSheet = FindSheet(XLBook, .SheetName)
            If .LocalGroups.Count = 0 Or IsNothing(XLSheet) Then Exit Sub
            Log("Adding Groups to " & .SheetName)
            If FormOutput Then Status.Panels(0).Text = "Adding Groups to " & .SheetName
            ' Runs before the loop below that reads LocalGroupList, LocalGroupData,
            ' LocalParameterList, LocalParameterData and LocalGroupLevel.
            .CalculateLocalGroupsAndParameters()
            ' Nodes start at row 2 + header; groups, then parameters, follow them.
            Entity = .NoOutputNodes + 2 + IIf(ColumnNumberHeadersIncluded, 1, 0)
            ' E.g. 10 output nodes with the column-number header give Entity 13 for the first
            ' group. Entity is not reset between the two parts, so parameters follow straight
            ' after the last group.
            For Part = 0 To 1
                Names = If(Part = 0, .LocalGroupList, .LocalParameterList)
                Data = If(Part = 0, .LocalGroupData, .LocalParameterData)
                ' A missing list or data array skips only that part.
                If IsNothing(Names) Or IsNothing(Data) Then Continue For
                ' Only as many entries as both the name list and the data rows provide are
                ' written.
                For g = 0 To Math.Min(Names.GetUpperBound(0), Data.GetUpperBound(0))
                    PutCell(XLSheet, .TransposeOutput, Entity, LeftColumnCount + 1, Names(g))
                    ' A group whose level is below LeftColumnCount also gets its name in column
                    ' level + 1. With three left columns, a level-0 group is written in column 1
                    ' as well as column 4.
                    If Part = 0 AndAlso .LocalGroupLevel(g) < LeftColumnCount Then PutCell(XLSheet, .TransposeOutput, Entity, .LocalGroupLevel(g) + 1, Names(g))
                    ' Pos counts written times, so deselected times leave no gap. If times 0 and 2
                    ' are selected, t = 2 goes to column LeftColumnCount + 3.
                    Pos = 0
                    For t = 0 To Math.Min(.NoTimesteps - 1, Data.GetUpperBound(1))
                        ' Selected times beyond NoOutputTimeSteps are not written, keeping the
                        ' layout in step with the nodes' columns.
                        If .OutputTimeStepsBool(t) And Pos < .NoOutputTimeSteps Then
                            ' Empty groups (NaN) and unmatched min/max (infinite) stay blank.
                            If Not (Single.IsNaN(Data(g, t)) Or Single.IsInfinity(Data(g, t))) Then PutCell(XLSheet, .TransposeOutput, Entity, Pos + LeftColumnCount + 2, Data(g, t))
                            ' Pos advances even for a blank value, so later values stay under
                            ' their own time headings.
                            Pos += 1
                        End If
                    Next
                    Entity += 1
                Next
            Next
        End With
    End Sub

    ''' <summary>
    ''' Adds a sheet per graphical table: title, header, then a row per node with its least value
    ''' on the MinSheets, greatest on the MaxSheets, the limits and the user points' values.
    ''' </summary>
    Public Sub CreateXLGraphicalTables(ByRef XLBook As Excel.Workbook, Optional ByVal ColumnNumberHeadersIncluded As Boolean = False, Optional ByVal FormOutput As Boolean = False, Optional ByRef Status As StatusBar = Nothing, Optional ByRef Progress As ProgressBar = Nothing, Optional ByVal LeftColumnCount As Integer = 3)
        Dim XLSheet As Excel.Worksheet
        Dim i, x, c, t As Integer
        Dim S As String
        Dim Ds As tarpDataSetCollection.tarpDataSet
        Dim Points() As tarpGraphicalTableCollection.tarpGraphicalTable.tarpGTUserPoint
        Dim Row() As Object
        For i = 0 To tarpGraphicalTables.Count - 1
            With tarpGraphicalTables(i)
                Log("Creating Graphical Table " & .SheetName)
                If FormOutput Then
                    Status.Panels(0).Text = "Creating Graphical Tables (" & .SheetName & ")"
                    Application.DoEvents()
                    ' DoEvents lets the form handle clicks. When IsRunning is then False, the
                    ' remaining tables are not created.
                    If Not IsRunning Then Log("User Cancelled operation") : Exit For
                End If
                ' Excel refuses a sheet name already in the workbook, so the naming line throws if
                ' a sheet with this name exists.
                XLSheet = XLBook.Sheets.Add
                XLSheet.Name = .SheetName
                XLSheet.Cells(1, 1).Value = .Title
                ' The six user points go into one array so a single loop fills columns H to M.
                Points = {.UserPoint1, .UserPoint2, .UserPoint3, .UserPoint4, .UserPoint5, .UserPoint6}
                ' Seven fixed headings, then six slots that the loop below fills with the point
                ' descriptions.
                Row = {"Node", "Min", "Max", "Lower Outer Limit", "Lower Inner Limit", "Upper Inner Limit", "Upper Outer Limit", "", "", "", "", "", ""}
                ' Pass x = 0 writes the headings and passes x >= 1 write node NodeNos(x). Output
                ' starts at row 3 (x + 3), leaving row 2 below the title unwritten.
                For x = 0 To .NodeNos.GetUpperBound(0)
                    If x > 0 Then Row = {.NodeNos(x), ExtremeValue(.MinSheets, .NodeNos(x), True), ExtremeValue(.MaxSheets, .NodeNos(x), False), .LowerOuterLimit, .LowerInnerLimit, .UpperInnerLimit, .UpperOuterLimit, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing}
                    For c = 0 To 5
                        Ds = tarpDataSets(Points(c).SheetName)
                        ' A point whose sheet is not a data set, or has no time steps, leaves its
                        ' slot as Row holds it: "" in the header and Nothing for nodes.
                        If IsNothing(Ds) OrElse IsNothing(Ds.TimeSteps) Then Continue For
                        S = Points(c).TimeStep.Trim
                        ' "SS" in any case selects SSIndex. Otherwise a time matches by trimmed
                        ' text or, when both pass IsNumericPlus, by value, so "100" matches
                        ' "1.0E2". FindIndex gives -1 when nothing matches, and the cell is left
                        ' empty.
                        t = If(S.ToUpper = "SS", Ds.SSIndex, Array.FindIndex(Ds.TimeSteps, Function(T1) T1.Trim = S OrElse (Common.IsNumericPlus(T1) AndAlso Common.IsNumericPlus(S) AndAlso Val(T1) = Val(S))))
                        Row(c + 7) = If(x = 0, Points(c).Description, If(t < 0, Nothing, DataValue(Ds, .NodeNos(x), t)))
                    Next
                    For c = 0 To 12
                        XLSheet.Cells(x + 3, c + 1).Value = Row(c)
                    Next
                Next
            End With
        Next
    End Sub

    ' Least (or greatest) value of Name over the output times of Sheets(1...).
    Private Shared Function ExtremeValue(ByVal Sheets() As String, ByVal Name As String, ByVal Least As Boolean) As Object
        Dim Ds As tarpDataSetCollection.tarpDataSet
        Dim V As Object, Best As Object = Nothing
        ' The loop starts at index 1, so Sheets(0) is ignored, as in CheckDefinitions.
        For s As Integer = 1 To Sheets.GetUpperBound(0)
            Ds = tarpDataSets(Sheets(s))
            ' Names without a data set are skipped rather than reported.
            If IsNothing(Ds) Then Continue For
            For t As Integer = 0 To Ds.NoTimesteps - 1
                If Not Ds.OutputTimeStepsBool(t) Then Continue For
                V = DataValue(Ds, Name, t)
                ' Nothing means Name is neither a node nor a group of this sheet, so its remaining
                ' times are skipped and the next sheet is tried.
                If IsNothing(V) Then Exit For
                ' (V < Best) = Least replaces Best with a smaller V when seeking the least, and
                ' with any V not smaller otherwise. For values 3, 7, 5 the least is 3: 7 < 3 is
                ' False, which differs from True, so 3 is kept.
                If IsNothing(Best) OrElse (V < Best) = Least Then Best = V
            Next
        Next
        ' Nothing when no sheet holds the name, which leaves the cell empty.
        Return Best
    End Function

    ' Value at time T of node (else group) Name in Ds, in the user's units, or Nothing.
    Private Shared Function DataValue(ByVal Ds As tarpDataSetCollection.tarpDataSet, ByVal Name As String, ByVal T As Integer) As Object
        ' Nodes match NodeList exactly, with case counting. i is the NodeList position that
        ' ConvertValue needs, while GetNodeIndex gives the index into the data.
        Dim i As Integer = If(IsNothing(Ds.NodeList), -1, Array.IndexOf(Ds.NodeList, Name))
        If i <> -1 Then Return Ds.ConvertValue(Ds.GetDataPoint(Ds.GetNodeIndex(Name), T), i)
        ' Group values are returned as stored, without a ConvertValue call.
        If IsNothing(Ds.LocalGroupData) Or IsNothing(Ds.LocalGroupList) Then Return Nothing
        For i = 0 To Math.Min(Ds.LocalGroupList.GetUpperBound(0), Ds.LocalGroupData.GetUpperBound(0))
            ' Groups match with case and surrounding spaces ignored.
            If Trim(Ds.LocalGroupList(i)).ToUpper = Name.Trim.ToUpper Then Return Ds.LocalGroupData(i, T)
        Next
        Return Nothing
    End Function

    ' The sheet named Name (case ignored, as in Excel), or Nothing.
    Private Shared Function FindSheet(ByVal XLBook As Excel.Workbook, ByVal Name As String) As Excel.Worksheet
        ' Excel's Worksheets collection is indexed from 1.
        For i As Integer = 1 To XLBook.Worksheets.Count
            If UCase(XLBook.Worksheets(i).Name) = UCase(Name) Then Return XLBook.Worksheets(i)
        Next
        Return Nothing
    End Function

    ' Writes Value at row Entity, column Item, swapped when transposed.
    Private Shared Sub PutCell(ByVal XLSheet As Excel.Worksheet, ByVal Transposed As Boolean, ByVal Entity As Integer, ByVal Item As Integer, ByVal Value As Object)
        ' Entity 13 and Item 4 write cell (13, 4) normally and (4, 13) when transposed, so groups
        ' become columns.
        If Transposed Then XLSheet.Cells(Item, Entity).Value = Value Else XLSheet.Cells(Entity, Item).Value = Value
    End Sub

    Private Shared Sub Log(ByVal Text As String)
        ' Nothing is written when no log stream is open. "hh" is a 12-hour clock, so 1 AM and 1 PM
        ' both read "01".
        If Not IsNothing(LogStream) Then LogStream.WriteLine(Format(Now, "hh:mm:ss") & ": " & Text)
    End Sub

    Partial Public Class tarpDataSetCollection
        Inherits System.Collections.CollectionBase

        Partial Public Class tarpDataSet
            ''' <summary>
            ''' Writes the data as ToCSV does: header "Node#"/"Cond#" and output times, a line per
            ''' output node (or per time, transposed), in the user's units. Group columns, header and
            ''' Min/Avg/... take 4+ of MaxColumns (MaxRows transposed); later times are deselected.
            ''' Every MaxRows nodes start a file named as WriteDataToExcel imports it (SheetName2...).
            ''' </summary>
            Public Sub WriteDataToCSVFile(Optional ByRef Filename As String = "", Optional ByRef UseMatrixData As Boolean = False, Optional ByRef TruncateTimesteps As Boolean = True, Optional ByVal MaxColumns As Integer = 256, Optional ByVal MaxRows As Integer = 65536)
                Dim Fso As New Common.FSO2
                Dim Range As New Common.NodeRange
                Dim Nodes As New List(Of Integer), Times As New List(Of Integer)
                Dim Out As System.IO.StreamWriter = Nothing
                Dim Header, Line, Base As String
                Dim j, r, c, Limit As Integer
                Dim Inv As Globalization.CultureInfo = Globalization.CultureInfo.InvariantCulture
                ' By default the file goes beside the source file, named after the sheet with a
                ' .CSV extension.
                If Filename = "" Then Filename = Fso.GetParentFolderName(SourceFile) & "\" & SheetName & ".CSV"
                ' CSV data are loaded only when ConstantData is absent and matrix data are not
                ' requested.
                If IsNothing(ConstantData) And Not UseMatrixData Then GetCSVData()
                ' A blank criterion switches the FilterOutput field itself off, not only for this
                ' call.
                If Trim(FilterCriteria) = "" Then FilterOutput = False
                If FilterOutput Then Range.StoreRange(FilterCriteria, Nothing)
                For r = 0 To NoNodes - 1
                    ' Nodes holds NodeList positions in NodeList order.
                    If Not FilterOutput OrElse Range.CheckRange(NodeList(r)) Then Nodes.Add(r)
                Next
                ' E.g. MaxColumns 256, not transposed, with only Min and Max included: 256 - 4 - 2
                ' = 250 times.
                Limit = IIf(TransposeOutput, MaxRows, MaxColumns) - 4 - {IncludeMin, IncludeAvg, IncludeMax, IncludeTimeMin, IncludeTimeMax, IncludeDelta}.Count(Function(b) b)
                For j = 0 To NoTimesteps - 1
                    ' Applies when truncating or transposed. When the selected time number Limit +
                    ' 1 is reached, it and all later times are cleared from the data set's own
                    ' OutputTimeStepsBool, and the filtered cycle and SS indexes are clamped to
                    ' Limit - 1. The warning appears once, because no later time stays selected.
                    If OutputTimeStepsBool(j) And Times.Count = Limit And (TruncateTimesteps Or TransposeOutput) Then
                        Log("WARNING: " & SheetName & " output truncated to " & Limit & " timesteps")
                        WarningsEncountered = True
                        LastCycleStartFiltered = Math.Min(LastCycleStartFiltered, Limit - 1) : LastCycleEndFiltered = Math.Min(LastCycleEndFiltered, Limit - 1) : SSIndexFiltered = Math.Min(SSIndexFiltered, Limit - 1)
                        Array.Clear(OutputTimeStepsBool, j, NoTimesteps - j)
                    ElseIf OutputTimeStepsBool(j) Then
                        Times.Add(j)
                    End If
                Next
                ' Transposed, nodes become columns after the time column, so at most MaxColumns -
                ' 1 are kept: 300 nodes with 256 columns keep 255.
                If TransposeOutput And TruncateTimesteps And Nodes.Count > MaxColumns - 1 Then Nodes.RemoveRange(MaxColumns - 1, Nodes.Count - MaxColumns + 1)
                ' These fields are overwritten here and read later, e.g. NoOutputNodes places
                ' groups in CreateGroupsOnDataSetSheets.
                NoOutputTimeSteps = Times.Count
                NoOutputNodes = Nodes.Count
                OutputNodeList = Nodes.Select(Function(n) NodeList(n)).ToArray
                ' OutputNodeIndexes becomes 0 to n - 1, positions in OutputNodeList.
                OutputNodeIndexes = Enumerable.Range(0, NoOutputNodes).ToArray
                ' An index of -1 makes Value write an empty field.
                Dim Idx() As Integer = OutputNodeList.Select(Function(n) GetNodeIndex(n)).ToArray
                ' Times are converted only when the units differ and the text is numeric, so "SS"
                ' is kept as is. Converted times use the invariant culture, giving a "." decimal
                ' point in any locale.
                Dim TimeText = Function(n As Integer) If(ConvertTimeFrom = ConvertTimeTo Or Not Common.IsNumericPlus(TimeSteps(n)), TimeSteps(n), (Val(TimeSteps(n)) * ConversionArray(0, ConvertTimeFrom, ConvertTimeTo, 0)).ToString(Inv))
                ' Value of output node n at output time m.
                Dim Value = Function(n As Integer, m As Integer) If(Idx(n) = -1, "", ConvertValue(GetDataPoint(Idx(n), Times(m)), Nodes(n)).ToString("R", Inv))
                ' Parameters starting with "G" are labelled "Cond#", all others "Node#".
                Header = IIf(SourceParameter Like "G*", "Cond#", "Node#")
                For c = 0 To IIf(TransposeOutput, NoOutputNodes, NoOutputTimeSteps) - 1
                    Header &= "," & If(TransposeOutput, OutputNodeList(c), TimeText(Times(c)))
                Next
                ' Base is used to name the continuation files.
                Base = Fso.GetBaseName(Filename)
                Try
                    Out = New System.IO.StreamWriter(Filename)
                    Out.WriteLine(Header)
                    For r = 0 To IIf(TransposeOutput, NoOutputTimeSteps, NoOutputNodes) - 1
                        ' Every MaxRows data lines start a new file with the same header. With
                        ' SheetName "Temps" and Base "Temps_run", row 65536 of 65536-row files
                        ' opens "Temps2_run"; a base not starting with the sheet name gets the
                        ' number appended instead.
                        If r > 0 And r Mod MaxRows = 0 Then
                            Out.Close()
                            Line = If(SheetName <> "" AndAlso Base.StartsWith(SheetName), SheetName & (r \ MaxRows + 1) & Base.Substring(SheetName.Length), Base & (r \ MaxRows + 1))
                            Out = New System.IO.StreamWriter(Fso.GetParentFolderName(Filename) & "\" & Line & "." & Fso.GetExtensionName(Filename))
                            Out.WriteLine(Header)
                        End If
                        Line = If(TransposeOutput, TimeText(Times(r)), OutputNodeList(r))
                        For c = 0 To IIf(TransposeOutput, NoOutputNodes, NoOutputTimeSteps) - 1
                            Line &= "," & If(TransposeOutput, Value(c, r), Value(r, c))
                        Next
                        Out.WriteLine(Line)
                    Next
                Catch ex As Exception
                    ' Any failure while opening or writing logs an error and sets
                    ' ErrorEncountered. Lines already written stay in the file, and Finally closes
                    ' it.
                    Log("ERROR: " & Filename & " could not be written: " & ex.Message)
                    ErrorEncountered = True
                Finally
                    If Not IsNothing(Out) Then Out.Close()
                End Try
            End Sub

            ' Value V of NodeList(N) in the user's units, converted as group data are.
            Public Function ConvertValue(ByVal V As Single, ByVal N As Integer) As Single
                ' No conversion when both unit pairs already match.
                If ConvertParam1From = ConvertParam1To And ConvertParam2From = ConvertParam2To Then Return V
                Select Case SourceParameter
                    ' Only temperature adds an offset (index 1) after scaling by the factor (index
                    ' 0).
                    Case "T" : Return V * ConversionArray(1, ConvertParam1From, ConvertParam1To, 0) + ConversionArray(1, ConvertParam1From, ConvertParam1To, 1)
                    Case "Q" : Return V * ConversionArray(2, ConvertParam1From, ConvertParam1To, 0)
                    ' The divisor comes from the second unit pair and is 1 when either of its
                    ' codes is negative.
                    Case "Q""" : Return V * ConversionArray(2, ConvertParam1From, ConvertParam1To, 0) / If(ConvertParam2From < 0 Or ConvertParam2To < 0, 1, ConversionArray(3, ConvertParam2From, ConvertParam2To, 0))
                    ' N must be a NodeList position, since NodeTypeList(N) chooses the table: "L"
                    ' uses table 4 with the first unit pair, anything else uses table 3 with the
                    ' second.
                    Case "G" : Return V * If(NodeTypeList(N) = "L", ConversionArray(4, ConvertParam1From, ConvertParam1To, 0), ConversionArray(3, ConvertParam2From, ConvertParam2To, 0))
                    Case "C" : Return V * ConversionArray(6, ConvertParam1From, ConvertParam1To, 0)
                End Select
                ' Any other parameter is returned unchanged.
                Return V
            End Function

            Public Sub CreateGroupsOnBLSinkDataSetSheetsBL(ByRef XLBook As Excel.Workbook, ByVal DataSetIndex As Integer, Optional ByVal ColumnNumberHeadersIncluded As Boolean = False, Optional ByVal FormOutput As Boolean = False, Optional ByRef Status As StatusBar = Nothing, Optional ByRef Progress As ProgressBar = Nothing, Optional ByVal LeftColumnCount As Integer = 3)
                ' Forwards all arguments unchanged to the shared group writer.
                CreateGroupsOnDataSetSheets(XLBook, DataSetIndex, ColumnNumberHeadersIncluded, FormOutput, Status, Progress, LeftColumnCount)
            End Sub

            Public Sub CreateGroupsOnBLSinkDataSetSheetsSinks(ByRef XLBook As Excel.Workbook, ByVal DataSetIndex As Integer, Optional ByVal ColumnNumberHeadersIncluded As Boolean = False, Optional ByVal FormOutput As Boolean = False, Optional ByRef Status As StatusBar = Nothing, Optional ByRef Progress As ProgressBar = Nothing, Optional ByVal LeftColumnCount As Integer = 3)
                ' Same as the BL variant: a plain call to the shared group writer with all
                ' arguments unchanged.
                CreateGroupsOnDataSetSheets(XLBook, DataSetIndex, ColumnNumberHeadersIncluded, FormOutput, Status, Progress, LeftColumnCount)
            End Sub
        End Class
    End Class
End Class
