' Applies each configured RadkManipulation to a text input file, copying it line by line to an
' output file while changing the conductor lines that fall within each action's node ranges. A set
' of flags tracks which HEADER block the reader is in: data lines under CONDUCTOR DATA are matched
' and transformed, and the conductor numbers each action touched are recorded in order. In the
' VARIABLES block, G assignments and DA11MC calls that refer to those recorded conductors then get
' the same comment, delete, renumber or scale treatment. List actions also write CSV or
' fixed-width files, and a CSV can be imported into an Excel sheet. CloseRadkStreams releases
' every open stream when the work stops early.
Imports System.IO
Imports ToCVR.Common

Imports excel = Microsoft.Office.Interop.Excel

Partial Public Class tarpSession
    Inherits Control


#Region "Public Methods"

#Region "Create"
    ''' <summary>
    ''' Processes every entry of tarpRadkManipulations in turn. When FormOutput is True, Progress
    ''' and Status must both be supplied, because they are used without a null check. XLBook is only
    ''' needed by ListToExcel actions. Any runtime error jumps to xErrHandler, which abandons the
    ''' remaining manipulations. Failing to open the input or output file also ends the whole
    ''' method, not just the current entry.
    ''' </summary>
    Sub CreateXLRadkManipulations(Optional ByRef XLBook As excel.Workbook = Nothing, Optional ByVal FormOutput As Boolean = False, Optional ByVal Status As StatusBar = Nothing, Optional ByVal Progress As ProgressBar = Nothing)
        Dim c As String
        Dim t As StreamReaderPlus
        Dim ToText As StreamWriter
        Dim fc As String
        Dim CondExpr As String

        Dim k As Integer
        ' Per action, this is the number of conductors recorded in tmpLastConds during the data
        ' pass. In the variables block it is reused as a cursor to the next expected conductor.
        Dim NumLastConds() As Long
        Dim OGCond As String
        Dim i As Integer
        Dim CondBlock As Boolean
        Dim NodeBlock As Boolean
        Dim IsComment As Boolean
        Dim ValHeaders As Boolean
        ' Row-by-column buffer of CSV text for the ListToExcel outputs. Each column is one
        ' distinct CSV file, selected by ValueType(i), and row 1 holds the header.
        Dim idx(,) As String

        Dim ToTextArr() As StreamWriter
        ' Counts the distinct ListToExcel CSV files opened so far. It is also the next column
        ' index handed out to ValueType.
        Dim ToTextCount As Byte
        Dim ToExcel() As excel.Worksheet
        Dim XLSheet As excel.Worksheet

        Dim cNo As Long
        Dim ColPos As Long

        Dim InputRadkFileSize As Single
        Dim InputRadkFileRead As Single
        Dim UpdatePercent As Byte
        Dim UpdateIncrement As Byte
        Dim OrigInputFile As String
        Dim InputFile As String

        ' ToExcelStartCol holds each action's next idx row to fill. ToTxtStartCol stays at 1 until
        ' the rows wrap, and then marks that data is being appended as a further column block.
        Dim ToExcelStartCol() As Integer
        Dim ToTxtStartCol() As Integer

        Dim FS As New FSO2

        Dim InputPoint As Integer
        On Error GoTo xErrHandler

        ' Progress is dereferenced here without a check, so FormOutput=True with no ProgressBar
        ' raises an error.
        If FormOutput Then Progress.Visible = True

        ' tmpLastConds(i, n) holds the n-th original conductor number matched by action i, in the
        ' order it appeared in the conductor data.
        Dim tmpLastConds(,) As Long
        ' Next new conductor number for a Renumber action. It is held as a negative value so the
        ' sign can later be swapped for "G".
        Dim ToTextLastCond() As Long

        Dim CountConds As Integer
        Dim UsedContour As Boolean
        Dim chpd As String
        Dim chpd2 As String
        Dim ReplaceVal As String
        Dim Params() As String
        Dim ValueType() As Byte
        Dim Arg1 As String, Arg2 As String, Arg3 As String

        Dim FromRange() As NodeRange
        Dim ToRange() As NodeRange


        Dim tmpString As String
        Dim tmpSingle As Single

        ToTextCount = 0
        ' tmpString doubles as the last checkpoint text that the error handler reports.
        tmpString = Format(Now, "hh:mm:ss") & ": Creating RadkManipulations"
        LogStream.WriteLine(tmpString)
        If tarpPreference.DebugTable Then MsgBox(tmpString)

        ' Each manipulation has its own input and output files, action arrays and state; nothing
        ' carries over between iterations.
        For InputPoint = 0 To tarpRadkManipulations.Count - 1
            On Error GoTo xErrHandler
            Cursor.Current = Cursors.WaitCursor

            tmpString = Format(Now, "hh:mm:ss") & ": Opening TextStream"
            If tarpPreference.DebugGUI Then MsgBox(tmpString)

            With tarpRadkManipulations.Item(InputPoint)

                ' Every per-action array is sized by the Action upper bound. The setup loop fills
                ' indices from 1, so element 0 is only touched by the IF/ELSE reset loops.
                ReDim FromRange(.Action.GetUpperBound(0))
                ReDim ToRange(.Action.GetUpperBound(0))
                ReDim ToTextArr(.Action.GetUpperBound(0))
                ReDim ToExcel(.Action.GetUpperBound(0))
                ReDim ValueType(.Action.GetUpperBound(0))
                ReDim ToExcelStartCol(.Action.GetUpperBound(0))
                ReDim ToTxtStartCol(.Action.GetUpperBound(0))
                ' Starts with room for 50000 recorded conductors per action. The second dimension
                ' is grown with ReDim Preserve when it nears full, since only the last dimension
                ' can be preserved.
                ReDim tmpLastConds(.Action.GetUpperBound(0), 50000)
                ReDim NumLastConds(.Action.GetUpperBound(0))
                ReDim ToTextLastCond(.Action.GetUpperBound(0))


                'now populate the FromRange() and ToRange()
                For i = 1 To .Action.GetUpperBound(0)
                    FromRange(i) = New NodeRange
                    ToRange(i) = New NodeRange
                    ' Each range string is resolved against tarpGroups, so later CheckRange calls
                    ' can test a single node name.
                    FromRange(i).StoreRange(.FromRange(i), tarpGroups)
                    ToRange(i).StoreRange(.ToRange(i), tarpGroups)
                    ' Row 1 of idx is the header, so the data rows for each ListToExcel action
                    ' start at row 2.
                    ToExcelStartCol(i) = 2
                    ToTxtStartCol(i) = 1
                    ToTextLastCond(i) = 0

                    Select Case .Action(i)
                        Case tarpRadkManipulationCollection.tarpRadkManipulation.RadkManipulationActions.Comment

                        Case tarpRadkManipulationCollection.tarpRadkManipulation.RadkManipulationActions.Delete

                        Case tarpRadkManipulationCollection.tarpRadkManipulation.RadkManipulationActions.ListToExcel
                            If IsNothing(XLBook) Then
                                MsgBox("No Excel Instance defined for RadkManipulation " & .SheetName)

                            Else
                                ' If no sheet matches, the loop finishes with k = Count + 1, and
                                ' that value is what the following test uses to detect a missing
                                ' sheet.
                                For k = 1 To XLBook.Worksheets.Count
                                    If XLBook.Worksheets.Item(k).name = .Value(i) Then Exit For
                                Next
                                If k = XLBook.Worksheets.Count + 1 Then
                                    ToExcel(i) = XLBook.Worksheets.Add()
                                    ToExcel(i).Name = .Value(i)
                                End If
                            End If
                            ' Actions whose Value matches an earlier action's Value share that
                            ' action's writer and idx column. When no match is found, k ends equal
                            ' to i; for i = 1 the loop body never runs and k is already 1.
                            For k = 1 To i - 1
                                If .Value(k) = .Value(i) Then
                                    ToTextArr(i) = ToTextArr(k)
                                    ValueType(i) = ValueType(k)
                                    Exit For
                                End If
                            Next
                            If k = i Then
                                ' The CSV is created beside the input file and named after the
                                ' sheet. The Excel import at the end reads it from that same path.
                                ToTextArr(i) = OpenStreamWriter(FS.GetParentFolderName(.InputRadkFile) & "\" & .Value(i) & ".csv", True, True, True)
                                ValueType(i) = ToTextCount
                                ToTextCount = ToTextCount + 1
                            End If

                        Case tarpRadkManipulationCollection.tarpRadkManipulation.RadkManipulationActions.ListToFile
                            For k = 1 To i - 1
                                If .Value(k) = .Value(i) Then
                                    ToTextArr(i) = ToTextArr(k)
                                    Exit For
                                End If
                            Next
                            If k = i Then
                                ' For ListToFile, Value is used directly as the output file path.
                                ToTextArr(i) = OpenStreamWriter(.Value(i), True, True, True)
                            End If
                        Case tarpRadkManipulationCollection.tarpRadkManipulation.RadkManipulationActions.RemoveSubmodel
                        Case tarpRadkManipulationCollection.tarpRadkManipulation.RadkManipulationActions.Renumber
                            fc = .Value(i)
                            ' The start number is stored negated, e.g. Value "500" gives -500. A
                            ' non-integer Value falls back to 1, giving -1.
                            If IsInteger(fc) Then ToTextLastCond(i) = CLng(fc) Else ToTextLastCond(i) = 1
                            If ToTextLastCond(i) > 0 Then ToTextLastCond(i) = -ToTextLastCond(i)
                        Case tarpRadkManipulationCollection.tarpRadkManipulation.RadkManipulationActions.Scale

                        Case tarpRadkManipulationCollection.tarpRadkManipulation.RadkManipulationActions.Sum
                            ' Sum uses Value as a running total kept as text. It starts at "0."
                            ' and is overwritten with each new sum.
                            .Value(i) = "0."
                    End Select
                Next

                If ToTextCount > 0 Then
                    ' 65536 rows per CSV column. Once a column's rows are used up, ListToExcel
                    ' wraps back to row 2 and appends alongside the earlier data.
                    ReDim idx(65536, ToTextCount - 1)
                    For k = 0 To ToTextCount - 1
                        idx(1, k) = "CondNo,Node I,Node J,CondVal"
                    Next
                End If

                ' A failed open returns Nothing rather than raising. A bare file name is then
                ' retried relative to the session file's folder.
                t = OpenStreamReader(.InputRadkFile, True, True, True)
                InputFile = .InputRadkFile
                If IsNothing(t) Then
                    If Not .InputRadkFile Like "*\*" And SessionFilename <> "" Then
                        If FS.FileExists(FS.GetParentFolderName(SessionFilename) & "\" & .InputRadkFile) Then
                            t = OpenStreamReader(FS.GetParentFolderName(SessionFilename) & "\" & .InputRadkFile, True, True, True)
                            InputFile = FS.GetParentFolderName(SessionFilename) & "\" & .InputRadkFile
                        End If
                    End If
                    If IsNothing(t) Then
                        MsgBox("Error creating TextStream for reading Input Radk File:" & vbCrLf & .InputRadkFile)
                        ErrorEncountered = True
                        ' Closes whatever is open and leaves the method, so any later
                        ' manipulations are not run.
                        CloseRadkStreams(t, Nothing, ToTextArr)
                        Exit Sub

                    End If
                End If

                InputRadkFileRead = 0
                UpdatePercent = 5
                ' The size is only used to turn bytes read into a progress fraction.
                InputRadkFileSize = FS.GetFile(t.Filename).Size
                UpdateIncrement = 5

                ' When input and output are the same file, output goes to a temporary "<name>bak"
                ' file. That file is copied over the input after both streams are closed.
                If .InputRadkFile = .OutputRadkFile Then
                    ToText = OpenStreamWriter(.OutputRadkFile & "bak", True, True, True)
                    OrigInputFile = .OutputRadkFile & "bak"
                Else
                    ToText = OpenStreamWriter(.OutputRadkFile, True, True, True)
                    OrigInputFile = .OutputRadkFile
                End If
                If IsNothing(ToText) Then
                    If Not .OutputRadkFile Like "*\*" And SessionFilename <> "" Then
                        ' The session-folder retry for the output is only attempted when the input
                        ' file exists in the session folder.
                        If FS.FileExists(FS.GetParentFolderName(SessionFilename) & "\" & .InputRadkFile) Then
                            If .InputRadkFile = .OutputRadkFile Then
                                ToText = OpenStreamWriter(FS.GetParentFolderName(SessionFilename) & "\" & .OutputRadkFile & "bak", True, True, True)
                                OrigInputFile = FS.GetParentFolderName(SessionFilename) & "\" & .OutputRadkFile & "bak"
                            Else
                                ToText = OpenStreamWriter(FS.GetParentFolderName(SessionFilename) & "\" & .OutputRadkFile, True, True, True)
                                OrigInputFile = FS.GetParentFolderName(SessionFilename) & "\" & .OutputRadkFile
                            End If
                        End If
                    End If
                    If IsNothing(ToText) Then
                        MsgBox("Error creating TextStream for writing to Output Radk File:" & vbCrLf & .OutputRadkFile)
                        ErrorEncountered = True
                        CloseRadkStreams(t, ToText, ToTextArr)
                        Exit Sub
                    End If
                End If
                ' Writes a comment preamble that lists every action with its ranges, before any
                ' copied lines.
                ToText.WriteLine("C TARP RadkManipulation performed the following actions:")
                For i = 1 To .Action.GetUpperBound(0)
                    Select Case .Action(i)
                        Case tarpRadkManipulationCollection.tarpRadkManipulation.RadkManipulationActions.Comment
                            chpd = "C    COMMENT "
                        Case tarpRadkManipulationCollection.tarpRadkManipulation.RadkManipulationActions.Delete
                            chpd = "C    DELETE "
                        Case tarpRadkManipulationCollection.tarpRadkManipulation.RadkManipulationActions.ListToExcel
                            chpd = "C    LIST TO EXCEL SHEET " & .Value(i)
                        Case tarpRadkManipulationCollection.tarpRadkManipulation.RadkManipulationActions.ListToFile
                            chpd = "C    LIST TO FILE " & .Value(i)
                        Case tarpRadkManipulationCollection.tarpRadkManipulation.RadkManipulationActions.RemoveSubmodel
                            chpd = "C    REMOVE SUBMODEL "
                        Case tarpRadkManipulationCollection.tarpRadkManipulation.RadkManipulationActions.Renumber
                            chpd = "C    RENUMBER STARTING WITH " & .Value(i)
                        Case tarpRadkManipulationCollection.tarpRadkManipulation.RadkManipulationActions.Scale
                            chpd = "C    SCALE BY " & .Value(i)
                        Case tarpRadkManipulationCollection.tarpRadkManipulation.RadkManipulationActions.Sum
                            chpd = "C    SUM "
                    End Select
                    chpd = chpd & " for all conductors where Node I/J is in range: " & .FromRange(i)
                    chpd = chpd & " and Node J/I is in range: " & .ToRange(i)
                    ToText.WriteLine(chpd)
                Next
                ToText.WriteLine("C")

                ' ValHeaders starts True, so conductor data lines are recognised even before any
                ' HEADER line has been read.
                ValHeaders = True
                Do
                    'read RadkLine
                    c = t.ReadLine()

                    OGCond = c

                    If IsNothing(c) Then Exit Do
                    ' Adds two to each line length to approximate the CR/LF terminator that
                    ' ReadLine strips.
                    InputRadkFileRead = InputRadkFileRead + (c.Length + 2.0)

                    ' Lines starting with C are comments. They fall through with OGCond already
                    ' set to the raw line, so they are copied unchanged.
                    If c Like "C*" Then

                    ElseIf c Like "HEADER**" Then
                        If c.ToUpper Like "*NODE DATA*" Then
                            ' Only one block flag is set at a time. NodeBlock, ValHeaders,
                            ' CondBlock and IsComment select which branch below handles the
                            ' following lines.
                            NodeBlock = True
                            ValHeaders = False
                            CondBlock = False
                            IsComment = False
                            If tarpRadkManipulations.Item(InputPoint).CommentNodeHeader Then
                                OGCond = "C" & c
                            End If
                        ElseIf c.ToUpper Like "*CONDUCTOR DATA*" Then
                            NodeBlock = False
                            ValHeaders = True
                            CondBlock = False
                            IsComment = False
                            If tarpRadkManipulations.Item(InputPoint).CommentCondHeader Then
                                OGCond = "C" & c
                            End If
                        ElseIf c.ToUpper Like "*VARIABLES*" Then
                            NodeBlock = False
                            ValHeaders = False
                            CondBlock = True
                            IsComment = False
                            ' With OutputOnlyConductorData, the VARIABLES header and its body are
                            ' dropped from the output.
                            If tarpRadkManipulations.Item(InputPoint).OutputOnlyConductorData Then OGCond = ""
                        ElseIf c.ToUpper Like "*ARRAY DATA*" Then
                            NodeBlock = False
                            ValHeaders = False
                            CondBlock = False
                            IsComment = True
                            If tarpRadkManipulations.Item(InputPoint).OutputOnlyConductorData Then OGCond = ""
                        End If

                    ElseIf NodeBlock And tarpRadkManipulations.Item(InputPoint).CommentNodeHeader Then
                        ' Every line in the node block is commented out along with its header.
                        OGCond = "C" & c

                    ElseIf IsComment And tarpRadkManipulations.Item(InputPoint).OutputOnlyConductorData Then
                        OGCond = ""

                    ElseIf CondBlock Then
                        ' Any variables line that matches none of the patterns below is copied as
                        ' read.
                        OGCond = c
                        If tarpRadkManipulations.Item(InputPoint).OutputOnlyConductorData Then
                            OGCond = ""
                        ElseIf c Like "[M ]*IF*NSOL*" Then        'if
                            For k = 0 To tmpLastConds.GetUpperBound(0)
                                NumLastConds(k) = 0
                            Next
                            For i = 0 To .Action.GetUpperBound(0)
                                If .Value.GetUpperBound(0) > 0 Then
                                    fc = .Value(i)
                                    If IsInteger(fc) Then ToTextLastCond(i) = CLng(fc)
                                    If ToTextLastCond(i) > 0 Then ToTextLastCond(i) = -ToTextLastCond(i)
                                End If
                            Next
                            ' The line is re-emitted trimmed, with "M" and ten spaces in front.
                            OGCond = "M" & Space(10) & c.Trim
                        ElseIf c Like "[M ]* G*=*" Then
                            If c.Substring(0, 1).ToUpper = "M" Then c = c.Substring(1)
                            c = c.Trim
                            ' For "G100 = expr", IndexOf("=") is 5, so Substring(1, 4) gives
                            ' "100 ", trimmed to "100". CondExpr keeps the "=" and everything after it.
                            fc = c.Substring(1, c.IndexOf("=") - 1).Trim
                            ' CondExpr keeps the "=" and the expression after it, so "G100 = 1.0"
                            ' gives "= 1.0".
                            CondExpr = c.Substring(c.IndexOf("=")).Trim
                            If Not IsInteger(fc) Then MsgBox("Illegal value found for conductor number: " & fc)
                            ' Negated because the data lines carry conductor numbers with a
                            ' leading minus. G100 must compare equal to the recorded -100.
                            cNo = -CLng(fc)
                            fc = "G" & fc
                            OGCond = ""
                            For i = 1 To .Action.GetUpperBound(0)
                                UsedContour = False
                                ' Matches only the next recorded conductor for this action. The
                                ' variables block must therefore refer to matched conductors in
                                ' the same order as the data lines.
                                If cNo = tmpLastConds(i, NumLastConds(i)) Then
                                    UsedContour = True
                                    NumLastConds(i) = NumLastConds(i) + 1
                                End If
                                If UsedContour Then
                                    Select Case .Action(i)
                                        Case tarpRadkManipulationCollection.tarpRadkManipulation.RadkManipulationActions.Comment
                                            ' "C" is a prefix, so the rebuilt line becomes a
                                            ' commented "CM ..." line.
                                            OGCond = "C"
                                        Case tarpRadkManipulationCollection.tarpRadkManipulation.RadkManipulationActions.Delete
                                            c = ""
                                        Case tarpRadkManipulationCollection.tarpRadkManipulation.RadkManipulationActions.Renumber
                                            fc = ToTextLastCond(i).ToString
                                            ' Replaces the minus sign with G, so -500 becomes
                                            ' "G500". The counter then moves to -501 for the next
                                            ' conductor.
                                            Mid(fc, 1, 1) = "G"
                                            ToTextLastCond(i) = ToTextLastCond(i) - 1
                                        Case tarpRadkManipulationCollection.tarpRadkManipulation.RadkManipulationActions.Scale
                                            CondExpr = CondExpr & " * " & .Value(i)
                                    End Select
                                End If
                            Next
                            ' A deleted conductor leaves c empty, so nothing is written for it.
                            If c <> "" Then OGCond = OGCond & "M" & Space(12) & fc & CondExpr
                        ElseIf c Like "[M ]*ELSE*" Then        'ELSE
                            For k = 0 To tmpLastConds.GetUpperBound(0)
                                NumLastConds(k) = 0
                            Next
                            For i = 0 To .Action.GetUpperBound(0)
                                If .Value.GetUpperBound(0) > 0 Then
                                    fc = .Value(i)
                                    If IsInteger(fc) Then ToTextLastCond(i) = CLng(fc)
                                    If ToTextLastCond(i) > 0 Then ToTextLastCond(i) = -ToTextLastCond(i)
                                End If
                            Next
                            OGCond = "M" & Space(10) & "ELSE"
                        ElseIf c Like "[M ]*CALL DA11MC(*" Then
                            If c.Substring(0, 1).ToUpper = "M" Then c = c.Substring(1)
                            c = c.Trim
                            ' Joins continuation lines until the call's closing parenthesis is
                            ' reached. Hitting end of file reports the partial call and stops
                            ' joining.
                            Do Until c.Substring(c.Length - 1, 1) = ")"
                                fc = t.ReadLine()
                                If IsNothing(fc) Then
                                    MsgBox("Partial DA11MC line found, but it is not completed.." & vbCrLf & c)
                                    Exit Do
                                End If
                                ' Skips the first six characters of each continuation line before
                                ' appending its text.
                                c = c & fc.Substring(6).Trim
                            Loop
                            ' The call is split into pieces at the commas. Params(1) to Params(3)
                            ' are copied back unchanged, Params(4) is the value that Scale
                            ' multiplies, and Params(5) carries the conductor.
                            Params = ParseString(c, ",", CountConds, True)
                            Arg1 = Params(1)
                            Arg2 = Params(2)
                            Arg3 = Params(3)
                            ReplaceVal = Params(4)
                            ' Drops the last two characters of Params(5) to get the conductor
                            ' name. The first character of fc is then skipped to read the number.
                            fc = Params(5).Substring(0, Params(5).Length - 2)
                            If Not IsInteger(fc.Substring(1)) Then MsgBox("Illegal value found for conductor number: " & fc)
                            cNo = -CLng(fc.Substring(1))
                            OGCond = ""
                            For i = 1 To .Action.GetUpperBound(0)
                                UsedContour = False
                                If cNo = tmpLastConds(i, NumLastConds(i)) Then
                                    UsedContour = True
                                    NumLastConds(i) = NumLastConds(i) + 1
                                    ' Keeps at least ten spare slots in the second dimension by
                                    ' adding 10000 when the count comes within ten of the bound.
                                    If NumLastConds(i) > tmpLastConds.GetUpperBound(1) - 10 Then
                                        ReDim Preserve tmpLastConds(.Action.GetUpperBound(0), NumLastConds(i) + 10000)
                                    End If
                                End If
                                If UsedContour Then
                                    Select Case .Action(i)
                                        Case tarpRadkManipulationCollection.tarpRadkManipulation.RadkManipulationActions.Comment
                                            OGCond = "C"
                                        Case tarpRadkManipulationCollection.tarpRadkManipulation.RadkManipulationActions.Delete
                                            c = ""
                                        Case tarpRadkManipulationCollection.tarpRadkManipulation.RadkManipulationActions.Renumber
                                            fc = ToTextLastCond(i).ToString
                                            Mid$(fc, 1, 1) = "G"
                                            ToTextLastCond(i) = ToTextLastCond(i) - 1
                                        Case tarpRadkManipulationCollection.tarpRadkManipulation.RadkManipulationActions.Scale
                                            ReplaceVal = ReplaceVal & " * " & .Value(i)
                                    End Select
                                End If
                            Next
                            If c <> "" Then
                                OGCond = OGCond & "M" & Space(12) & Params(0) & "," & Arg1 & ", "
                                ' Each argument is added only while the line stays under 73
                                ' characters, which keeps text within column 72. Otherwise the
                                ' line is flushed and a continuation line is started.
                                If Len(OGCond & Arg2 & ", ") < 73 Then
                                    OGCond = OGCond & Arg2 & ", "
                                Else
                                    ToText.WriteLine(OGCond)
                                    If OGCond Like "C*" Then
                                        ' "M" plus four spaces puts "1" in column 6 as the
                                        ' continuation mark, matching the Substring(6) used when
                                        ' reading. A commented call keeps its C prefix on every
                                        ' continuation line.
                                        OGCond = "CM" & Space(4) & "1" & Space(18) & Arg2 & ", "
                                    Else
                                        OGCond = "M" & Space(4) & "1" & Space(18) & Arg2 & ", "
                                    End If
                                End If
                                If Len(OGCond & Arg3 & ", ") < 73 Then
                                    OGCond = OGCond & Arg3 & ", "
                                Else
                                    ToText.WriteLine(OGCond)
                                    If OGCond Like "C*" Then
                                        OGCond = "CM" & Space(4) & "1" & Space(18) & Arg3 & ", "
                                    Else
                                        OGCond = "M" & Space(4) & "1" & Space(18) & Arg3 & ", "
                                    End If
                                End If
                                If Len(OGCond & ReplaceVal & ", ") < 73 Then
                                    OGCond = OGCond & ReplaceVal & ", "
                                Else
                                    ToText.WriteLine(OGCond)
                                    If OGCond Like "C*" Then
                                        OGCond = "CM" & Space(4) & "1" & Space(18) & ReplaceVal & ", "
                                    Else
                                        OGCond = "M" & Space(4) & "1" & Space(18) & ReplaceVal & ", "
                                    End If
                                End If
                                If Len(OGCond & fc & " )") < 73 Then
                                    OGCond = OGCond & fc & " )"
                                Else
                                    ToText.WriteLine(OGCond)
                                    If OGCond Like "C*" Then
                                        OGCond = "CM" & Space(4) & "1" & Space(18) & fc & " )"
                                    Else
                                        OGCond = "M" & Space(4) & "1" & Space(18) & fc & " )"
                                    End If
                                End If
                            End If
                        ElseIf c Like "[M ]*ENDIF*" Then
                            ' ENDIF is normalised like IF and ELSE. It does not reset the
                            ' conductor cursors.
                            OGCond = "M" & Space(10) & "ENDIF"
                        End If

                    ElseIf ValHeaders And c.Trim Like "[-]*" And SubstringCount(c, ",") >= 3 Then   'VALDAT data
                        chpd = ""
                        ' Text after "$" is kept in chpd as a trailing comment, and only the part
                        ' before it is parsed.
                        If c Like "*$*" Then
                            chpd = c.Substring(c.IndexOf("$") + 1).Trim
                            c = c.Substring(0, c.IndexOf("$")).Trim
                        End If
                        ' All spaces are removed, so the four fields can be re-padded to the
                        ' configured widths later.
                        c = c.Replace(" ", "")
                        Params = ParseString(c, ",", CountConds, True)
                        OGCond = ""
                        chpd2 = ""
                        ' Only lines with exactly four fields (conductor, node I, node J, value)
                        ' are tested against the actions.
                        If CountConds = 4 Then
                            For i = 1 To .Action.GetUpperBound(0)
                                UsedContour = False
                                ' "*" means any node. With one side wildcarded, it is enough for
                                ' either node of the conductor to lie in the other range.
                                If .FromRange(i) = "*" And .ToRange(i) = "*" Then
                                    UsedContour = True
                                ElseIf .FromRange(i) = "*" And .ToRange(i) <> "*" Then
                                    If ToRange(i).CheckRange(Params(1), True) Then UsedContour = True
                                    If Not UsedContour AndAlso ToRange(i).CheckRange(Params(2), True) Then UsedContour = True
                                ElseIf .FromRange(i) <> "*" And .ToRange(i) = "*" Then
                                    If FromRange(i).CheckRange(Params(1), True) Then UsedContour = True
                                    If Not UsedContour AndAlso FromRange(i).CheckRange(Params(2), True) Then UsedContour = True
                                Else
                                    ' With both ranges given, the pair matches in either
                                    ' direction. For example, From=1-10 and To=20-30 match both
                                    ' "-5,3,25" and "-5,25,3".
                                    If FromRange(i).CheckRange(Params(1), True) And ToRange(i).CheckRange(Params(2), True) Then UsedContour = True
                                    If Not UsedContour AndAlso FromRange(i).CheckRange(Params(2), True) And ToRange(i).CheckRange(Params(1), True) Then UsedContour = True
                                End If
                                If UsedContour Then
                                    ' The same growth rule as in the DA11MC pass, applied before a
                                    ' new conductor is stored.
                                    If NumLastConds(i) > tmpLastConds.GetUpperBound(1) - 10 Then
                                        ReDim Preserve tmpLastConds(.Action.GetUpperBound(0), NumLastConds(i) + 10000)
                                    End If
                                    Select Case .Action(i)
                                        Case tarpRadkManipulationCollection.tarpRadkManipulation.RadkManipulationActions.Comment
                                            ' Comment and Delete record the conductor and then
                                            ' stop, so later actions neither see it nor record it.
                                            tmpLastConds(i, NumLastConds(i)) = CLng(Params(0)) : NumLastConds(i) = NumLastConds(i) + 1 : OGCond = "C"
                                            Exit For
                                        Case tarpRadkManipulationCollection.tarpRadkManipulation.RadkManipulationActions.Delete
                                            ' Clearing c makes the rebuild below write nothing for
                                            ' this line.
                                            tmpLastConds(i, NumLastConds(i)) = CLng(Params(0)) : NumLastConds(i) = NumLastConds(i) + 1 : c = ""
                                            Exit For
                                        Case tarpRadkManipulationCollection.tarpRadkManipulation.RadkManipulationActions.ListToExcel
                                            If Not IsNothing(XLBook) Then
                                                ' After row 65536 is filled, the index returns to
                                                ' row 2. The header row gains another ",,"-separated
                                                ' block so the next rows sit beside the earlier
                                                ' ones.
                                                If ToExcelStartCol(i) = 65537 Then
                                                    ToExcelStartCol(i) = 2
                                                    'write the column headers to file
                                                    ToTxtStartCol(i) += 5
                                                    idx(1, ValueType(i)) = idx(1, ValueType(i)) & ",,CondNo,Node I,Node J,CondVal"
                                                End If
                                                'write the data into the csv file, keeping track of the current line index
                                                If ToTxtStartCol(i) = 1 Then
                                                    c = Params(0) & "," & Params(1) & "," & Params(2) & "," _
                                                          & Params(3)
                                                    idx(ToExcelStartCol(i), ValueType(i)) = c
                                                Else
                                                    c = idx(ToExcelStartCol(i), ValueType(i)) & ",," & Params(0) & "," & Params(1) & "," & Params(2) & "," _
                                                          & Params(3)
                                                    idx(ToExcelStartCol(i), ValueType(i)) = c
                                                End If
                                                ToExcelStartCol(i) += 1
                                            End If

                                        Case tarpRadkManipulationCollection.tarpRadkManipulation.RadkManipulationActions.ListToFile
                                            c = ""
                                            ' Pads each field so it ends just before its comma at
                                            ' a running column. With CondNoWidth=6, "-100" becomes
                                            ' " -100," and with NodeIWidth=6, node "10" follows as
                                            ' "   10,". A field longer than its width is not
                                            ' padded and pushes the rest right.
                                            ColPos = .CondNoWidth - 1
                                            If Not (Params(0).ToString.Length > ColPos) Then
                                                c = c & Space(CInt(ColPos - Params(0).ToString.Length))
                                            End If
                                            c = c & Params(0).ToString & ","
                                            ColPos = ColPos + .NodeIWidth
                                            If Not (Params(1).ToString.Length + c.Length > ColPos) Then
                                                c = c & Space(CInt(ColPos - Params(1).ToString.Length - c.Length))
                                            End If
                                            c = c & Params(1) & ","
                                            ColPos = ColPos + .NodeJWidth
                                            If Not (Params(2).ToString.Length + c.Length > ColPos) Then
                                                c = c & Space(CInt(ColPos - Params(2).ToString.Length - c.Length))
                                            End If
                                            c = c & Params(2) & ","
                                            c = c & " " & Params(3)
                                            ColPos = ColPos + .CondValWidth
                                            If chpd.Trim <> "" Then
                                                If Not (c.Length > ColPos) Then
                                                    c = c & Space(CInt(ColPos - c.Length))
                                                End If
                                                c = c & "$ " & chpd.Trim
                                            End If
                                            ToTextArr(i).WriteLine(c)

                                        Case tarpRadkManipulationCollection.tarpRadkManipulation.RadkManipulationActions.RemoveSubmodel
                                            ' Drops everything up to the first dot of each node
                                            ' name, so "SUB.10" becomes "10" in the rewritten
                                            ' line.
                                            If Params(1) Like "*[.]*" Then Params(1) = Params(1).Substring(Params(1).IndexOf(".") + 1)
                                            If Params(2) Like "*[.]*" Then Params(2) = Params(2).Substring(Params(2).IndexOf(".") + 1)
                                        Case tarpRadkManipulationCollection.tarpRadkManipulation.RadkManipulationActions.Renumber
                                            ' Records the old number, then hands out the negative
                                            ' counter value as the new conductor number. For
                                            ' example, -100 becomes -500, and the next one becomes
                                            ' -501.
                                            tmpLastConds(i, NumLastConds(i)) = CLng(Params(0)) : NumLastConds(i) = NumLastConds(i) + 1
                                            Params(0) = ToTextLastCond(i).ToString : ToTextLastCond(i) = ToTextLastCond(i) - 1
                                        Case tarpRadkManipulationCollection.tarpRadkManipulation.RadkManipulationActions.Scale
                                            ' Scaling appends a multiplication to the value text,
                                            ' e.g. "0.5" becomes "0.5 * 2". Nothing is evaluated.
                                            tmpLastConds(i, NumLastConds(i)) = CLng(Params(0)) : NumLastConds(i) = NumLastConds(i) + 1 : Params(3) = Params(3) & " * " & tarpRadkManipulations.Item(InputPoint).Value(i)
                                        Case tarpRadkManipulationCollection.tarpRadkManipulation.RadkManipulationActions.Sum
                                            ' Non-numeric values are skipped. The total is kept as
                                            ' Single and written back to Value as text for the
                                            ' summary line.
                                            If IsNumericPlus(Params(3)) Then
                                                tmpSingle = CSng(.Value(i)) + CSng(Params(3))
                                                .Value(i) = tmpSingle.ToString.Trim
                                            End If
                                    End Select
                                End If
                            Next
                        End If
                        ' An empty c only comes from Delete. Otherwise the line is rebuilt from
                        ' Params, with any "C" prefix already in OGCond.
                        If c.Trim = "" Then
                            OGCond = ""
                        Else
                            ' Uses the same column layout as ListToFile. The padding uses
                            ' OGCond.Length, so a "C" prefix is counted in the later columns.
                            ColPos = .CondNoWidth - 1
                            If Not (Params(0).ToString.Length > ColPos) Then
                                OGCond = OGCond & Space(CInt(ColPos - Params(0).ToString.Length))
                            End If
                            OGCond = OGCond & Params(0).ToString & ","
                            ColPos = ColPos + .NodeIWidth
                            If Not (Params(1).ToString.Length + OGCond.Length > ColPos) Then
                                OGCond = OGCond & Space(CInt(ColPos - Params(1).ToString.Length - OGCond.Length))
                            End If
                            OGCond = OGCond & Params(1) & ","
                            ColPos = ColPos + .NodeJWidth
                            If Not (Params(2).ToString.Length + OGCond.Length > ColPos) Then
                                OGCond = OGCond & Space(CInt(ColPos - Params(2).ToString.Length - OGCond.Length))
                            End If
                            OGCond = OGCond & Params(2) & ","
                            OGCond = OGCond & " " & Params(3)
                            ColPos = ColPos + .CondValWidth
                            ' chpd can be Nothing when the line had no "$", so it is normalised
                            ' before Trim.
                            If IsNothing(chpd) Then chpd = ""
                            If chpd.Trim <> "" Then
                                If Not (OGCond.Length > ColPos) Then
                                    OGCond = OGCond & Space(CInt(ColPos - OGCond.Length))
                                End If
                                OGCond = OGCond & "$ " & chpd.Trim
                            End If
                        End If
                    Else
                        ' Lines outside every handled block are copied unchanged.
                        OGCond = c
                    End If

                    ' Blank results are never written. This drops deleted and suppressed lines,
                    ' and also empty input lines.
                    If OGCond.Trim <> "" Then ToText.WriteLine(OGCond)
                    ' Overall progress spans all manipulations; for two entries, halfway through
                    ' the second gives 100*(1+0.5)/2 = 75. UpdatePercent moves up at most one
                    ' 5-point step per line read.
                    If 100 * (InputPoint + InputRadkFileRead / InputRadkFileSize) / tarpRadkManipulations.Count > UpdatePercent + UpdateIncrement Then
                        UpdatePercent = UpdatePercent + UpdateIncrement
                        If FormOutput Then
                            Progress.Value = UpdatePercent
                            Progress.Refresh()
                            Status.Panels(0).Text = "Creating RadkManipulations (" & tarpRadkManipulations(InputPoint).SheetName & ")"
                            Status.Panels(2).Text = UpdatePercent.ToString & "%"
                            Status.Refresh()
                        End If
                    End If

                Loop

                ' After the input is exhausted, each action is finished in order. Sum writes its
                ' total as a comment, and list actions flush and close their outputs.
                For i = 1 To tarpRadkManipulations.Item(InputPoint).Action.GetUpperBound(0)
                    If tarpRadkManipulations.Item(InputPoint).Action(i) = tarpRadkManipulationCollection.tarpRadkManipulation.RadkManipulationActions.Sum Then
                        chpd = "C   Sum of Radks where Node I/J is in range " & tarpRadkManipulations.Item(InputPoint).FromRange(i) & " and Node J/I is in range " & tarpRadkManipulations.Item(InputPoint).ToRange(i) & " is " & tarpRadkManipulations.Item(InputPoint).Value(i)
                        ToText.WriteLine(chpd)
                    ElseIf tarpRadkManipulations.Item(InputPoint).Action(i) = tarpRadkManipulationCollection.tarpRadkManipulation.RadkManipulationActions.ListToFile Then
                        ToTextArr(i).Close()
                    ElseIf tarpRadkManipulations.Item(InputPoint).Action(i) = tarpRadkManipulationCollection.tarpRadkManipulation.RadkManipulationActions.ListToExcel AndAlso ToTextArr(i).BaseStream IsNot Nothing Then
                        ' Only non-empty idx rows are written, so unused rows up to 65536 are
                        ' skipped.
                        For k = 0 To idx.GetUpperBound(0)
                            If idx(k, ValueType(i)) <> "" Then ToTextArr(i).WriteLine(idx(k, ValueType(i)))
                        Next
                        ToTextArr(i).Close()

                        If Not IsNothing(XLBook) Then
                            XLSheet = XLBook.Sheets(tarpRadkManipulations.Item(InputPoint).Value(i))
                            With XLSheet
                                With .QueryTables
                                    ' Imports the CSV just closed into the sheet named by Value,
                                    ' starting at A1, as comma-delimited text with double-quote
                                    ' qualifiers.
                                    Dim qt As excel.QueryTable = .Add( _
                                        "TEXT;" & FS.GetParentFolderName(tarpRadkManipulations.Item(InputPoint).InputRadkFile) & "\" & tarpRadkManipulations.Item(InputPoint).Value(i) & ".csv", _
                                         XLSheet.Cells(1, 1), _
                                         Type.Missing)
                                    qt.Name = "Data1"
                                    qt.FieldNames = True
                                    qt.RowNumbers = False
                                    qt.FillAdjacentFormulas = False
                                    qt.PreserveFormatting = True
                                    qt.RefreshOnFileOpen = False
                                    qt.RefreshStyle = excel.XlCellInsertionMode.xlOverwriteCells
                                    qt.SavePassword = False
                                    qt.SaveData = True
                                    qt.AdjustColumnWidth = False
                                    qt.RefreshPeriod = 0
                                    qt.TextFilePromptOnRefresh = False
                                    qt.TextFilePlatform = 2
                                    qt.TextFileStartRow = 1
                                    qt.TextFileParseType = excel.XlTextParsingType.xlDelimited
                                    qt.TextFileTextQualifier = excel.XlTextQualifier.xlTextQualifierDoubleQuote

                                    qt.TextFileConsecutiveDelimiter = False
                                    qt.TextFileTabDelimiter = False
                                    qt.TextFileSemicolonDelimiter = False
                                    qt.TextFileCommaDelimiter = True
                                    qt.TextFileSpaceDelimiter = False


                                    ' BackgroundQuery:=False makes the refresh finish before the
                                    ' next statement runs.
                                    qt.Refresh(BackgroundQuery:=False)
                                    qt = Nothing
                                End With
                                ' Deletes the sheet's first query table but leaves the imported
                                ' cells. When the sheet had none before, that is the table just
                                ' added.
                                .QueryTables(1).Delete()
                            End With
                        End If
                    End If
                Next i


                ' Both streams must be closed before the in-place copy below can read and
                ' overwrite the files.
                ToText.Close()
                t.Close()
                ' For an in-place run, the original input is saved as a .bak file named from its
                ' base name in the same folder. The temporary "<name>bak" output is then copied
                ' over the input and deleted.
                If .InputRadkFile = .OutputRadkFile Then
                    FS.CopyFile(.InputRadkFile, FS.GetParentFolderName(.InputRadkFile) & "\" & FS.GetBaseName(.InputRadkFile) & ".bak", True)
                    FS.CopyFile(.InputRadkFile & "bak", .InputRadkFile, True)
                    FS.DeleteFile(.InputRadkFile & "bak")
                End If

            End With
        Next InputPoint
        Exit Sub

' Shows and logs the checkpoint, the current manipulation and the error text, and flags the
' failure. It then closes every stream left open and returns without resuming.
xErrHandler:
        MsgBox("Error in tarpSession.CreateXLRadkManipulations" & vbCrLf & "Last known checkpoint was " & tmpString & vbCrLf & " on RadkManipulation " & tarpRadkManipulations.Item(InputPoint).SheetName & vbCrLf & Err.Description & vbCrLf & "at line number " & Err.Erl)
        LogStream.WriteLine("Error in tarpSession.CreateXLRadkManipulations" & vbCrLf & "Last known checkpoint was " & tmpString & vbCrLf & " on RadkManipulation " & tarpRadkManipulations.Item(InputPoint).SheetName & vbCrLf & Err.Description & vbCrLf & "at line number " & Err.Erl)
        ErrorEncountered = True
        If FormOutput Then Progress.Visible = False
        CloseRadkStreams(t, ToText, ToTextArr)
    End Sub

    ''' <summary>
    ''' Closes each stream that is not Nothing. The array may hold the same writer more than once
    ''' when actions share an output.
    ''' </summary>
    Private Sub CloseRadkStreams(ByVal Reader As StreamReaderPlus, ByVal Writer As StreamWriter, ByVal Writers() As StreamWriter)
        If Not IsNothing(Reader) Then Reader.Close()
        If Not IsNothing(Writer) Then Writer.Close()
        If Not IsNothing(Writers) Then
            For Each w As StreamWriter In Writers
                If Not IsNothing(w) Then w.Close()
            Next
        End If
    End Sub

#End Region

#End Region

End Class
