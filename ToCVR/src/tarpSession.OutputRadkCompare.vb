' Compares the positive conductances in two model text files, A and B, and writes the differences
' to a new Excel worksheet. OutputRadkCompare reads each file line by line and keeps the conductor
' rows of the conductor-data section under a normalized node-pair key. It then sorts each list by
' that key. One merge pass over the two sorted lists splits conductors into three groups: those
' only in A, those only in B, and those in both whose values differ by more than an allowed delta,
' fraction or product. When a workbook is given, each group is written to a temporary
' semicolon-delimited file, imported into the sheet through a query table, and the file is
' deleted.
Imports System.Runtime.InteropServices 'For Marshalling/UnMarshalling to use by Resource (e.g. language) DLLs
Imports _TARP
Imports Microsoft.VisualBasic
Imports System
Imports System.IO
Imports System.Resources
Imports System.Environment
Imports System.Windows.Forms 'for Timer
Imports System.Globalization
Imports System.CodeDom.Compiler
Imports System.Threading
Imports System.Math
Imports System.Drawing 'for Colors and Fonts

Partial Public Class tarpSession
    Inherits Control
#Region "Properties"
#Region "Custom Classes"
    Partial Public Class tarpRadkCompareCollection
        Inherits CollectionBase
        '''<summary>
        '''Element in tarpRadkCompareCollection for comparing two Radk models (user entered filename or passed from ONSET Charts
        '''</summary>
        Partial Public Class tarpRadkCompare

#Region "Methods tarpRadkCompare"
            ''' <summary>
            ''' Reads RadkFilenameA and RadkFilenameB and compares them. When XLBook is set, it adds
            ''' a sheet named SheetName; without a workbook the comparison still runs but nothing is
            ''' written. When FormOutput is True, Progress and Status are used without a null check,
            ''' so both must be supplied. The two file passes fill the bar only to about two thirds.
            ''' Any runtime error jumps to ErrorHandler.
            ''' </summary>
            Public Sub OutputRadkCompare(Optional ByRef XLBook As Microsoft.Office.Interop.Excel.Workbook = Nothing, _
                                 Optional ByVal FormOutput As Boolean = False, _
                                 Optional ByVal Status As StatusBar = Nothing, _
                                 Optional ByVal Progress As ProgressBar = Nothing)
                ' Section flags set by HEADER lines. Only StartedCondData lets a row be collected.
                Dim StartedNodeData As Boolean
                Dim StartedCondData As Boolean
                Dim StartedVars As Boolean
                Dim StartedArrays As Boolean
                ' i indexes A's rows while reading and merging, and is reused as a loop counter
                ' when writing the temporary files.
                Dim i As Long
                Dim fso As New FSO2
                Dim RadkCompareSheet As Microsoft.Office.Interop.Excel.Worksheet
                ' Byte holds column numbers up to 255.
                Dim SufCol As Byte
                Dim TextLine As String
                ' Field count filled in by ParseString for the current row.
                Dim cc As Integer
                Dim CondData() As String
                ' For one matched conductor: A minus B, that difference as a fraction of A, and
                ' the product of the two.
                Dim Both As Single
                Dim Percent As Single
                Dim Product As Single

                ' i2 walks B's rows as i walks A's. i2I, i2A and i2B count the rows gathered into
                ' BothArray, CondNoAB and CondNoBB during the merge.
                Dim i2 As Long
                Dim i2I As Long
                Dim i2A As Long
                Dim i2B As Long
                ' Prog counts characters read plus two per line for the line break. StepProgress
                ' is the file size, so their ratio approximates the fraction of the file consumed.
                ' ProgOld is the last percentage shown and ProgInc the step size.
                Dim Prog As Single
                Dim ProgOld As Integer
                Dim ProgInc As Integer
                Dim StepProgress As Single
                ' One reader serves file A and then file B. RadkAFilename and RadkBFilename keep
                ' the path that actually opened, which is later printed on the sheet.
                Dim InStreamA As StreamReaderPlus
                Dim OutStream As StreamWriter
                Dim BothFilename As String
                Dim RadkAFilename As String
                Dim RadkBFilename As String
                ' Last progress message; ErrorHandler quotes it to show how far the method got.
                Dim checkpoint As String
                On Error GoTo ErrorHandler
                If FormOutput Then
                    Progress.Visible = True
                End If

                'create array manipulations here
                checkpoint = Format(Now, "hh:mm:ss") & ": Creating RadkManipulations"
                ' The checkpoint goes to the session log when one is open, and to a message box
                ' only when the DebugTable preference is on.
                If IsNothing(LogStream) = False Then
                    LogStream.WriteLine(checkpoint)
                End If
                If tarpSession.tarpPreference.DebugTable Then MsgBox(checkpoint)
                System.Windows.Forms.Cursor.Current = Cursors.WaitCursor
                checkpoint = Format(Now, "hh:mm:ss") & ": Opening TextStream"
                If tarpSession.tarpPreference.DebugGUI Then MsgBox(checkpoint)
                ' First try the name exactly as stored.
                If fso.FileExists(RadkFilenameA) Then
                    InStreamA = tarpSession.OpenStreamReader(RadkFilenameA, True, True, True)
                    RadkAFilename = RadkFilenameA
                End If
                If IsNothing(InStreamA) Then
                    ' Fallback: a name with no backslash is looked up in the folder of the session
                    ' file, provided a session file is set. A name containing a backslash gets no
                    ' fallback.
                    If Not (RadkFilenameA Like "*\*") And tarpSession.SessionFilename <> "" Then
                        If fso.FileExists(fso.GetParentFolderName(tarpSession.SessionFilename) & "\" & RadkFilenameA) Then
                            InStreamA = tarpSession.OpenStreamReader(fso.GetParentFolderName(tarpSession.SessionFilename) & "\" & RadkFilenameA, True, True, True)
                        End If
                    End If
                    ' Neither location opened, so the method stops before any workbook change.
                    If IsNothing(InStreamA) Then
                        MsgBox("Error creating TextStream for reading to Output Radk File:" & vbCrLf & RadkFilenameA)
                        Exit Sub
                    End If
                    ' Only reached through the fallback, so the recorded path is the
                    ' session-folder one.
                    RadkAFilename = fso.GetParentFolderName(tarpSession.SessionFilename) & "\" & RadkFilenameA
                End If

                'copy those relevant data and call QuickSort
                Prog = 0
                ProgInc = 5
                StepProgress = fso.GetFile(RadkAFilename).Size
                ' Progress starts at 5%, so the first visible step is 10%. It is reached when
                ' 33.33 × Prog / StepProgress exceeds 10, that is after about 30% of file A.
                ProgOld = 5
                ' Rows before the first HEADER line count as conductor data because this flag
                ' starts True.
                StartedCondData = True

                ' Three parallel arrays indexed by i hold the conductor number, the normalized
                ' node-pair key and the conductance text. They start with 50001 slots.
                Dim CondNoJA2(0 To 50000) As String
                Dim CondValStringA(0 To 50000) As String
                Dim TempCondDataA(0 To 50000) As String
                i = 0
                While True 'read entire line at a time
                    ' A Nothing line marks the end of the stream and ends the pass.
                    TextLine = InStreamA.ReadLine
                    If IsNothing(TextLine) Then Exit While
                    Prog = Prog + TextLine.Length + 2
                    ' Lines matching C* are skipped and change neither the section nor the data.
                    If TextLine Like "C*" Then
                    ElseIf TextLine Like "HEADER**" Then
                        If TextLine.ToUpper Like "*NODE DATA*" Then
                            StartedNodeData = True
                            StartedCondData = False
                            StartedVars = False
                            StartedArrays = False
                        ElseIf TextLine.ToUpper Like "*CONDUCTOR DATA*" Then
                            StartedNodeData = False
                            StartedCondData = True
                            StartedVars = False
                            StartedArrays = False
                        ElseIf TextLine.ToUpper Like "*VARIABLES*" Then
                            StartedNodeData = False
                            StartedCondData = False
                            StartedVars = True
                            StartedArrays = False
                        ElseIf TextLine.ToUpper Like "*ARRAY DATA*" Then
                            StartedNodeData = False
                            StartedCondData = False
                            StartedVars = False
                            StartedArrays = True
                        End If
                    Else
                        ' Node, variable and array rows are ignored. A conductor row is kept only
                        ' if its trimmed text begins with a hyphen and it has at least three
                        ' commas, that is at least four fields.
                        If StartedNodeData Then
                        ElseIf StartedArrays Then
                        ElseIf StartedVars Then
                        ElseIf StartedCondData And TextLine.Trim Like "[-]*" And SubstringCount(TextLine, ",") >= 3 Then
                            'the remainder are CONDDATA
                            'Row Format: <Number>,         <Node>,         <Node>,     <Conductance>, <IsControllable:1 = Yes, 0 = No> : <Comment>
                            CondData = ParseString(TextLine, ",", cc, True)
                            ' With 4 or 5 fields, a trailing $ comment is cut off the conductance,
                            ' so "2.5 $ note" becomes "2.5". Spaces inside the conductor number
                            ' are also removed. Other field counts are used as parsed.
                            If cc = 4 Or cc = 5 Then 'old school WRNDAT2 (no comment) or Fixed Format CONDDATA
                                If CondData(3) Like "*$*" Then
                                    CondData(3) = CondData(3).Substring(0, CondData(3).IndexOf("$")).Trim
                                End If
                                CondData(0) = CondData(0).Replace(" ", "")
                            End If
                            ' A non-numeric conductance raises a message and the row is dropped.
                            ' Zero and negative values are dropped silently, so every stored value
                            ' is positive, which keeps the later division by A's value away from
                            ' zero.
                            If IsNumericPlus(CondData(3)) = False Then
                                MsgBox("Non-numeric value detected for conductance: " & CondData(3))
                            ElseIf CSng(CondData(3)) > 0 Then

                                CondNoJA2(i) = CondData(0)
                                ' The smaller node goes first. A conductor listed as 12,5 in one
                                ' file and 5,12 in the other therefore gets the same key "5;12"
                                ' and is matched in the merge.
                                If CompareValues(CondData(1), CondData(2), ">", Common.CompareOptions.LongThenString) Then
                                    TempCondDataA(i) = CondData(2) & ";" & CondData(1)
                                Else
                                    TempCondDataA(i) = CondData(1) & ";" & CondData(2)
                                End If
                                CondValStringA(i) = CondData(3)
                                i = i + 1
                                ' Arrays grow by 10000 before the next write would pass the end;
                                ' ReDim Preserve keeps the stored rows.
                                If CondNoJA2.GetUpperBound(0) <= i Then
                                    ReDim Preserve CondNoJA2(0 To i + 10000)
                                    ReDim Preserve TempCondDataA(0 To i + 10000)
                                    ReDim Preserve CondValStringA(0 To i + 10000)
                                End If
                            End If
                        End If
                    End If

                    ' File A fills the first third of the bar. The bar moves by at most one 5%
                    ' step per line read.
                    If FormOutput Then
                        'multiply percent by the fraction of total seen (from prev file)
                        If 33.33 * (Prog / StepProgress) > ProgOld + ProgInc Then
                            ProgOld = ProgOld + ProgInc
                            Progress.Value = ProgOld
                            Progress.Refresh()
                            Status.Panels(0).Text = "Creating RadkCompare (" & SheetName & ")"
                            Status.Panels(2).Text = ProgOld.ToString & "%"
                            Status.Refresh()
                        End If
                    End If
                End While
                InStreamA.Close()
                ' After the loop i is the row count, so i - 1 is the last used index and the
                ' arrays are cut to exactly the collected rows.
                i = i - 1
                ReDim Preserve CondNoJA2(0 To i)
                ReDim Preserve TempCondDataA(0 To i)
                ReDim Preserve CondValStringA(0 To i)

                ' The keys are sorted by node pair with the number and value arrays passed
                ' alongside. The merge below reads all three at the same index and relies on both
                ' lists using the same NodePair order.
                QuickSort(TempCondDataA, 0, i, True, Common.CompareOptions.NodePair, CondNoJA2, CondValStringA, Nothing, Nothing, -1, False, "Unknown")
                InStreamA = Nothing
                ' File B is opened with the same two-step lookup as file A, reusing the same
                ' reader.
                If fso.FileExists(RadkFilenameB) Then
                    InStreamA = tarpSession.OpenStreamReader(RadkFilenameB, True, True, True)
                    RadkBFilename = RadkFilenameB
                End If
                If IsNothing(InStreamA) Then
                    If Not (RadkFilenameB Like "*\*") And tarpSession.SessionFilename <> "" Then
                        If fso.FileExists(fso.GetParentFolderName(tarpSession.SessionFilename) & "\" & RadkFilenameB) Then
                            InStreamA = tarpSession.OpenStreamReader(fso.GetParentFolderName(tarpSession.SessionFilename) & "\" & RadkFilenameB, True, True, True)
                        End If
                    End If
                    If IsNothing(InStreamA) Then
                        MsgBox("Error creating TextStream for reading to Output Radk File:" & vbCrLf & RadkFilenameB)
                        Exit Sub
                    End If
                    RadkBFilename = fso.GetParentFolderName(tarpSession.SessionFilename) & "\" & RadkFilenameB
                End If

                'copy those relevant data and call QuickSort
                Prog = 0
                ProgInc = 5
                StepProgress = fso.GetFile(RadkBFilename).Size
                ' Max keeps the bar from moving backwards after file A.
                ProgOld = Max(ProgOld, 5)
                ' Only the conductor flag is set here. The other section flags keep the values
                ' file A left them with until B's first HEADER line.
                StartedCondData = True

                ' Same layout as the A arrays, indexed by i2.
                Dim CondNoJB2(0 To 50000) As String
                Dim CondValStringB(0 To 50000) As String
                Dim TempCondDataB(0 To 50000) As String
                i2 = 0
                While True 'read entire line at a time
                    TextLine = InStreamA.ReadLine
                    If IsNothing(TextLine) Then Exit While
                    Prog = Prog + TextLine.Length + 2
                    If TextLine Like "C*" Then
                    ElseIf TextLine Like "HEADER**" Then
                        If TextLine.ToUpper Like "*NODE DATA*" Then
                            StartedNodeData = True
                            StartedCondData = False
                            StartedVars = False
                            StartedArrays = False
                        ElseIf TextLine.ToUpper Like "*CONDUCTOR DATA*" Then
                            StartedNodeData = False
                            StartedCondData = True
                            StartedVars = False
                            StartedArrays = False
                        ElseIf TextLine.ToUpper Like "*VARIABLES*" Then
                            StartedNodeData = False
                            StartedCondData = False
                            StartedVars = True
                            StartedArrays = False
                        ElseIf TextLine.ToUpper Like "*ARRAY DATA*" Then
                            StartedNodeData = False
                            StartedCondData = False
                            StartedVars = False
                            StartedArrays = True
                        End If
                    Else
                        ' B's rows are filtered and keyed exactly as A's, so keys from both files
                        ' compare directly.
                        If StartedNodeData Then
                        ElseIf StartedArrays Then
                        ElseIf StartedVars Then
                        ElseIf StartedCondData And TextLine.Trim Like "[-]*" And SubstringCount(TextLine, ",") >= 3 Then
                            'the remainder are CONDDATA
                            'Row Format: <Number>,         <Node>,         <Node>,     <Conductance>, <IsControllable:1 = Yes, 0 = No> : <Comment>
                            CondData = ParseString(TextLine, ",", cc, True)
                            If cc = 4 Or cc = 5 Then 'old school WRNDAT2 (no comment) or Fixed Format CONDDATA
                                If CondData(3) Like "*$*" Then
                                    CondData(3) = CondData(3).Substring(0, CondData(3).IndexOf("$")).Trim
                                End If
                                CondData(0) = CondData(0).Replace(" ", "")
                            End If
                            If IsNumericPlus(CondData(3)) = False Then
                                MsgBox("Non-numeric value detected for conductance: " & CondData(3))
                            ElseIf CSng(CondData(3)) > 0 Then

                                CondNoJB2(i2) = CondData(0)
                                If CompareValues(CondData(1), CondData(2), ">", Common.CompareOptions.LongThenString) Then
                                    TempCondDataB(i2) = CondData(2) & ";" & CondData(1)
                                Else
                                    TempCondDataB(i2) = CondData(1) & ";" & CondData(2)
                                End If
                                CondValStringB(i2) = CondData(3)
                                i2 = i2 + 1
                                If CondNoJB2.GetUpperBound(0) <= i2 Then
                                    ReDim Preserve CondNoJB2(0 To i2 + 10000)
                                    ReDim Preserve TempCondDataB(0 To i2 + 10000)
                                    ReDim Preserve CondValStringB(0 To i2 + 10000)
                                End If
                            End If
                        End If
                    End If

                    ' File B fills the second third: the value starts at 33.33 and adds 33.33
                    ' times the fraction of B read.
                    If FormOutput Then
                        'multiply percent by the fraction of total seen (from prev file)
                        If 33.33 + 33.33 * (Prog / StepProgress) > ProgOld + ProgInc Then
                            ProgOld = ProgOld + ProgInc
                            Progress.Value = ProgOld
                            Progress.Refresh()
                            Status.Panels(0).Text = "Creating RadkCompare (" & SheetName & ")"
                            Status.Panels(2).Text = ProgOld.ToString & "%"
                            Status.Refresh()
                        End If
                    End If
                End While
                InStreamA.Close()
                i2 = i2 - 1
                ReDim Preserve CondNoJB2(0 To i2)
                ReDim Preserve TempCondDataB(0 To i2)
                ReDim Preserve CondValStringB(0 To i2)
                QuickSort(TempCondDataB, 0, i2, True, Common.CompareOptions.NodePair, CondNoJB2, CondValStringB, Nothing, Nothing, -1, False, "Unknown")
                ' Merge of the two sorted lists: i and i2 restart at zero, and each pass advances
                ' one or both of them.
                i = 0
                i2 = 0
                i2I = 0
                i2A = 0
                i2B = 0
                ' CondValsB holds the sort measure for each BothArray row. CondNoAB and CondNoBB
                ' collect A-only and B-only rows. All four grow by 1000 slots when full.
                Dim CondValsB(0 To 50000) As String
                Dim BothArray(0 To 50000) As String
                Dim CondNoAB(0 To 10000) As String
                Dim CondNoBB(0 To 10000) As String
                While True
                    ' Each index runs up to one past its list's upper bound. When both are past
                    ' the end, every row has been placed.
                    If i = CondNoJA2.GetUpperBound(0) + 1 And i2 = CondNoJB2.GetUpperBound(0) + 1 Then Exit While
                    ' Once A is exhausted, every remaining B row is B-only and is listed when its
                    ' value reaches MinimumRadk. The key already holds both nodes, so the row
                    ' reads number;nodeI;nodeJ;value.
                    If i = CondNoJA2.GetUpperBound(0) + 1 And Not i2 = CondNoJB2.GetUpperBound(0) + 1 Then
                        If CSng(CondValStringB(i2)) >= MinimumRadk Then
                            If CondNoBB.GetUpperBound(0) < i2B Then ReDim Preserve CondNoBB(0 To i2B + 1000)
                            CondNoBB(i2B) = CondNoJB2(i2) & ";" & TempCondDataB(i2) & ";" & CondValStringB(i2)
                            i2B = i2B + 1
                        End If
                        i2 = i2 + 1
                        Continue While
                    ElseIf i2 = CondNoJB2.GetUpperBound(0) + 1 And Not i = CondNoJA2.GetUpperBound(0) + 1 Then
                        ' Mirror case: B is exhausted, so the remaining A rows are A-only under
                        ' the same MinimumRadk filter.
                        If CSng(CondValStringA(i)) >= MinimumRadk Then
                            If CondNoAB.GetUpperBound(0) < i2A Then ReDim Preserve CondNoAB(0 To i2A + 1000)
                            CondNoAB(i2A) = CondNoJA2(i) & ";" & TempCondDataA(i) & ";" & CondValStringA(i)
                            i2A = i2A + 1
                        End If
                        i = i + 1
                        Continue While
                    End If
                    ' Equal keys mean the conductor exists in both files. It is compared when at
                    ' least one of the two values reaches MinimumRadk.
                    If TempCondDataA(i) = TempCondDataB(i2) Then
                        If (Not IsNumericPlus(CondValStringA(i))) Or (Not IsNumericPlus(CondValStringB(i2))) Then
                            MsgBox("Illegal value detected in Conductance Value")
                        ElseIf CSng(CondValStringA(i)) >= MinimumRadk Or CSng(CondValStringB(i2)) >= MinimumRadk Then
                            ' Example: A = 0.5 and B = 0.4 give Both = 0.1, Percent = 0.1 / 0.5 =
                            ' 0.2 and Product = 0.02. Percent is a fraction here; the sheet's %
                            ' Delta column shows it times 100.
                            Both = CSng(CondValStringA(i)) - CSng(CondValStringB(i2))
                            Percent = Both / CSng(CondValStringA(i))
                            Product = Both * Percent
                            ' A pair is listed when any one of the three absolute measures reaches
                            ' its threshold. A small change on a tiny conductance can therefore
                            ' still be reported through its percentage.
                            If Abs(Both) >= AllowableDelta Or Abs(Percent) >= AllowablePercentDelta Or Abs(Product) >= AllowableDeltaTimesPercentDelta Then
                                If BothArray.GetUpperBound(0) < i2I Then
                                    ReDim Preserve BothArray(0 To i2I + 1000)
                                    ReDim Preserve CondValsB(0 To i2I + 1000)
                                End If
                                ' Six semicolon fields: number in A, number in B, node I, node J,
                                ' value A, value B. They become columns K to P of the sheet.
                                BothArray(i2I) = CondNoJA2(i) & ";" & CondNoJB2(i2) & ";" & TempCondDataA(i) & ";" & CondValStringA(i) & ";" & CondValStringB(i2)
                                ' The chosen measure is stored as text at the same index, so
                                ' sorting CondValsB can carry BothArray with it.
                                Select Case SortBy
                                    Case 0 'Delta
                                        CondValsB(i2I) = Abs(Both).ToString
                                    Case 1 'percent
                                        CondValsB(i2I) = Abs(Percent).ToString
                                    Case 2 'percent * delta
                                        CondValsB(i2I) = Abs(Product).ToString
                                End Select
                                i2I = i2I + 1
                            End If
                        End If
                        ' A matched key consumes one entry from each list, whether or not it was
                        ' listed.
                        i = i + 1
                        i2 = i2 + 1
                    ElseIf CompareValues(TempCondDataA(i), TempCondDataB(i2), "<", Common.CompareOptions.NodePair) Then
                        ' A's key sorts first, so this conductor has no partner in B and only i
                        ' advances.
                        If Not IsNumericPlus(CondValStringA(i)) Then
                            MsgBox("Illegal value detected in Conductance Value")
                        ElseIf CSng(CondValStringA(i)) >= MinimumRadk Then
                            If CondNoAB.GetUpperBound(0) < i2A Then ReDim Preserve CondNoAB(0 To i2A + 1000)
                            CondNoAB(i2A) = CondNoJA2(i) & ";" & TempCondDataA(i) & ";" & CondValStringA(i)
                            i2A = i2A + 1
                            i = i + 1
                        Else
                            i = i + 1
                        End If
                    ElseIf CompareValues(TempCondDataA(i), TempCondDataB(i2), ">", Common.CompareOptions.NodePair) Then
                        ' B's key sorts first, so this conductor is B-only and only i2 advances.
                        If Not IsNumericPlus(CondValStringB(i2)) Then
                            MsgBox("Illegal value detected in Conductance Value")
                        ElseIf CSng(CondValStringB(i2)) >= MinimumRadk Then
                            If CondNoBB.GetUpperBound(0) < i2B Then ReDim Preserve CondNoBB(0 To i2B + 1000)
                            CondNoBB(i2B) = CondNoJB2(i2) & ";" & TempCondDataB(i2) & ";" & CondValStringB(i2)
                            i2B = i2B + 1
                            i2 = i2 + 1
                        Else
                            i2 = i2 + 1
                        End If
                    End If
                End While
                ' Each result is trimmed to its used length. Later steps read each one only when
                ' its counter is above zero.
                If i2I > 0 Then ReDim Preserve BothArray(0 To i2I - 1)
                If i2A > 0 Then ReDim Preserve CondNoAB(0 To i2A - 1)
                If i2B > 0 Then ReDim Preserve CondNoBB(0 To i2B - 1)
                ' Sorting needs at least two rows. CondValsB is not trimmed, but only indexes 0 to
                ' i2I - 1 are sorted, with BothArray passed along so the row texts follow their
                ' measures.
                If i2I - 1 > 0 Then
                    QuickSort(CondValsB, 0, i2I - 1, False, Common.CompareOptions.DoublePrecision, BothArray, Nothing, Nothing, Nothing, -1, False, "Unknown")
                End If
                '*******************************************************
                If Not IsNothing(XLBook) Then
                    ' The new sheet takes SheetName. If the workbook already has a sheet of that
                    ' name, Excel raises an error and control goes to ErrorHandler.
                    RadkCompareSheet = XLBook.Worksheets.Add

                    RadkCompareSheet.Name = SheetName

                    ' Everything is centered first; the two path cells are then set back to left
                    ' alignment.
                    RadkCompareSheet.Columns("A:IV").horizontalalignment = Microsoft.Office.Interop.Excel.XlHAlign.xlHAlignCenter
                    RadkCompareSheet.Cells(1, 1).value2 = "Radk A:"
                    RadkCompareSheet.Cells(2, 1).value2 = "Radk B:"
                    RadkCompareSheet.Cells(1, 2).value2 = RadkAFilename
                    RadkCompareSheet.Cells(2, 2).value2 = RadkBFilename
                    RadkCompareSheet.Cells(1, 2).horizontalalignment = Microsoft.Office.Interop.Excel.XlHAlign.xlHAlignLeft
                    RadkCompareSheet.Cells(2, 2).horizontalalignment = Microsoft.Office.Interop.Excel.XlHAlign.xlHAlignLeft

                    'this will be for CondNoA
                    RadkCompareSheet.Range("A4:D4").Merge()
                    RadkCompareSheet.Range("A4:D4").HorizontalAlignment = Microsoft.Office.Interop.Excel.XlHAlign.xlHAlignCenterAcrossSelection
                    RadkCompareSheet.Cells(4, 1).value2 = "Conductors only in Radk A"

                    'CondNoB
                    RadkCompareSheet.Range("F4:I4").Merge()
                    RadkCompareSheet.Range("F4:I4").HorizontalAlignment = Microsoft.Office.Interop.Excel.XlHAlign.xlHAlignCenterAcrossSelection
                    RadkCompareSheet.Cells(4, 6).value2 = "Conductors only in Radk B"

                    'Both
                    RadkCompareSheet.Range("K4:S4").Merge()
                    RadkCompareSheet.Range("K4:S4").HorizontalAlignment = Microsoft.Office.Interop.Excel.XlHAlign.xlHAlignCenterAcrossSelection
                    RadkCompareSheet.Cells(4, 11).value2 = "Dissimilar Conductors in Both A & B"

                    RadkCompareSheet.Range("A4:IV4").Font.Bold = True
                    ' Row 5 headings follow the field order of the temporary files. A-only rows
                    ' sit in A to D, B-only rows in F to I, and matched pairs in K to P, with
                    ' formula columns Q to S.
                    RadkCompareSheet.Cells(5, 1).value2 = "CondNoA"
                    RadkCompareSheet.Cells(5, 2).value2 = "Node I"
                    RadkCompareSheet.Cells(5, 3).value2 = "Node J"
                    RadkCompareSheet.Cells(5, 4).value2 = "CondValA"

                    RadkCompareSheet.Cells(5, 6).value2 = "CondNoB"
                    RadkCompareSheet.Cells(5, 7).value2 = "Node I"
                    RadkCompareSheet.Cells(5, 8).value2 = "Node J"
                    RadkCompareSheet.Cells(5, 9).value2 = "CondValB"

                    RadkCompareSheet.Cells(5, 11).value2 = "CondNoA"
                    RadkCompareSheet.Cells(5, 12).value2 = "CondNoB"
                    RadkCompareSheet.Cells(5, 13).value2 = "Node I"
                    RadkCompareSheet.Cells(5, 14).value2 = "Node J"
                    RadkCompareSheet.Cells(5, 15).value2 = "CondValA"
                    RadkCompareSheet.Cells(5, 16).value2 = "CondValB"
                    RadkCompareSheet.Cells(5, 17).value2 = "Delta"
                    RadkCompareSheet.Cells(5, 18).value2 = "% Delta"
                    RadkCompareSheet.Cells(5, 19).value2 = "Delta * %"
                    RadkCompareSheet.Range("A5:IV5").Font.Underline = True

                    ' A-only rows are written one per line to a temporary file in the folder of
                    ' the Excel output file and imported from there.
                    If i2A > 0 Then
                        BothFilename = fso.GetParentFolderName(tarpSession.AdditionalFiles.ExcelOutputFile) & "\" & SheetName & "_RadkA.txt"
                        OutStream = OpenStreamWriter(BothFilename, True, True, True)
                        For i = 0 To i2A - 1
                            OutStream.WriteLine(CondNoAB(i))
                        Next
                        OutStream.Close()
                        ' The query table reads the file as text into the sheet from row 6, column
                        ' A, overwriting cells. Semicolon is the only delimiter turned on,
                        ' matching how the rows were joined.
                        With RadkCompareSheet.QueryTables.Add( _
                                        Connection:="TEXT;" & BothFilename, _
                                        Destination:=RadkCompareSheet.Cells(6, 1))
                            .Name = "Data1"
                            .FieldNames = True
                            .RowNumbers = False
                            .FillAdjacentFormulas = False
                            .PreserveFormatting = True
                            .RefreshOnFileOpen = False
                            .RefreshStyle = Microsoft.Office.Interop.Excel.XlCellInsertionMode.xlOverwriteCells
                            .SavePassword = False
                            .SaveData = True
                            .AdjustColumnWidth = False
                            .RefreshPeriod = 0
                            .TextFilePromptOnRefresh = False
                            .TextFilePlatform = 2
                            .TextFileStartRow = 1
                            .TextFileParseType = Microsoft.Office.Interop.Excel.XlTextParsingType.xlDelimited
                            .TextFileTextQualifier = Microsoft.Office.Interop.Excel.XlTextQualifier.xlTextQualifierDoubleQuote
                            .TextFileConsecutiveDelimiter = False
                            .TextFileTabDelimiter = False
                            .TextFileSemicolonDelimiter = True
                            .TextFileCommaDelimiter = False
                            .TextFileSpaceDelimiter = False
                            ' BackgroundQuery False makes the import finish before the file is
                            ' deleted below.
                            .Refresh(BackgroundQuery:=False)
                        End With

                        ' Deleting the query table leaves the imported values in the cells. The
                        ' table is item 1 because each one is removed right after its import.
                        RadkCompareSheet.QueryTables.Item(1).Delete()
                        Kill(BothFilename)
                    End If
                ' B-only rows go through the same write, import and delete steps and land at row
                ' 6, column F.
                If i2B > 0 Then
                    BothFilename = fso.GetParentFolderName(tarpSession.AdditionalFiles.ExcelOutputFile.ToString) & "\" & SheetName & "_RadkB.txt"
                    OutStream = OpenStreamWriter(BothFilename, True, True, True)
                    For i2 = 0 To i2B - 1
                        OutStream.WriteLine(CondNoBB(i2))
                    Next
                    OutStream.Close()
                    With RadkCompareSheet.QueryTables.Add( _
                                    Connection:="TEXT;" & BothFilename, _
                                    Destination:=RadkCompareSheet.Cells(6, 6))
                        .Name = "Data1"
                        .FieldNames = True
                        .RowNumbers = False
                        .FillAdjacentFormulas = False
                        .PreserveFormatting = True
                        .RefreshOnFileOpen = False
                        .RefreshStyle = Microsoft.Office.Interop.Excel.XlCellInsertionMode.xlOverwriteCells
                        .SavePassword = False
                        .SaveData = True
                        .AdjustColumnWidth = False
                        .RefreshPeriod = 0
                        .TextFilePromptOnRefresh = False
                        .TextFilePlatform = 2
                        .TextFileStartRow = 1
                        .TextFileParseType = Microsoft.Office.Interop.Excel.XlTextParsingType.xlDelimited
                        .TextFileTextQualifier = Microsoft.Office.Interop.Excel.XlTextQualifier.xlTextQualifierDoubleQuote
                        .TextFileConsecutiveDelimiter = False
                        .TextFileTabDelimiter = False
                        .TextFileSemicolonDelimiter = True
                        .TextFileCommaDelimiter = False
                        .TextFileSpaceDelimiter = False
                        .Refresh(BackgroundQuery:=False)
                    End With

                    RadkCompareSheet.QueryTables.Item(1).Delete()
                    Kill(BothFilename)
                End If

                ' SufCol is the first column of the current matched-pairs block, starting at K
                ' (11).
                SufCol = 11
                If i2I > 0 Then
                    BothFilename = fso.GetParentFolderName(tarpSession.AdditionalFiles.ExcelOutputFile.ToString) & "\" & SheetName & "_Both.txt"

                    OutStream = OpenStreamWriter(BothFilename, True, True, True)
                    ' Each block holds at most 65531 rows, which fill rows 6 through 65536 of a
                    ' 65536-row sheet.
                    For i = 0 To i2I - 1
                        OutStream.WriteLine(BothArray(i))
                        ' When a block is full, its file is imported and a new block starts ten
                        ' columns to the right. For example, with 70000 rows the first 65531 land
                        ' in K to S and the other 4469 start at column U (21).
                        If (i + 1) Mod 65531 = 0 And i <> 0 Then
                            OutStream.Close()
                            ' Headings for the next block go at SufCol + 10 onward, before SufCol
                            ' itself moves.
                            RadkCompareSheet.Cells(5, SufCol + 10).value2 = "CondNoA"
                            RadkCompareSheet.Cells(5, SufCol + 11).value2 = "CondNoB"
                            RadkCompareSheet.Cells(5, SufCol + 12).value2 = "Node I"
                            RadkCompareSheet.Cells(5, SufCol + 13).value2 = "Node J"
                            RadkCompareSheet.Cells(5, SufCol + 14).value2 = "CondValA"
                            RadkCompareSheet.Cells(5, SufCol + 15).value2 = "CondValB"
                            RadkCompareSheet.Cells(5, SufCol + 16).value2 = "Delta"
                            RadkCompareSheet.Cells(5, SufCol + 17).value2 = "% Delta"
                            RadkCompareSheet.Cells(5, SufCol + 18).value2 = "Delta * %"
                            RadkCompareSheet.Range("A5:IV5").Font.Underline = True
                            ' These relative formulas compute |A − B|, 100·|A − B|/A and 100·(A −
                            ' B)²/A in columns SufCol+6 to +8. They read the values in SufCol+4
                            ' and SufCol+5.
                            RadkCompareSheet.Cells(6, SufCol + 6).formular1c1 = "=ABS(RC[-2]-RC[-1])"
                            RadkCompareSheet.Cells(6, SufCol + 7).formular1c1 = "=100*ABS((RC[-3]-RC[-2])/RC[-3])"
                            RadkCompareSheet.Cells(6, SufCol + 8).formular1c1 = "=100*ABS((RC[-4]-RC[-3])^2/RC[-4])"
                            With RadkCompareSheet.QueryTables.Add( _
                                    Connection:="TEXT;" & BothFilename, _
                                    Destination:=RadkCompareSheet.Cells(6, SufCol))
                                .Name = "Data1"
                                .FieldNames = True
                                .RowNumbers = False
                                .FillAdjacentFormulas = False
                                .PreserveFormatting = True
                                .RefreshOnFileOpen = False
                                .RefreshStyle = Microsoft.Office.Interop.Excel.XlCellInsertionMode.xlOverwriteCells
                                .SavePassword = False
                                .SaveData = True
                                .AdjustColumnWidth = False
                                .RefreshPeriod = 0
                                .TextFilePromptOnRefresh = False
                                .TextFilePlatform = 2
                                .TextFileStartRow = 1
                                .TextFileParseType = Microsoft.Office.Interop.Excel.XlTextParsingType.xlDelimited
                                .TextFileTextQualifier = Microsoft.Office.Interop.Excel.XlTextQualifier.xlTextQualifierDoubleQuote
                                .TextFileConsecutiveDelimiter = False
                                .TextFileTabDelimiter = False
                                .TextFileSemicolonDelimiter = True
                                .TextFileCommaDelimiter = False
                                .TextFileSpaceDelimiter = False
                                .Refresh(BackgroundQuery:=False)
                            End With
                            ' The formulas are filled down the whole block, to row 65536.
                            RadkCompareSheet.Range(RadkCompareSheet.Cells(6, SufCol + 6).address & ":" & RadkCompareSheet.Cells(65536, SufCol + 8).address).FillDown()
                            RadkCompareSheet.QueryTables.Item(1).Delete()
                            Kill(BothFilename)
                            SufCol = SufCol + 10
                            ' The same name is reused for the next block; the previous file was
                            ' deleted just above, so writing starts fresh.
                            BothFilename = fso.GetParentFolderName(tarpSession.AdditionalFiles.ExcelOutputFile.ToString) & "\" & SheetName & "_Both.txt"
                            OutStream = OpenStreamWriter(BothFilename, True, True, True)
                        End If
                    Next
                    ' Closes and imports the last, possibly partial, block at the current SufCol.
                    OutStream.Close()

                    With RadkCompareSheet.QueryTables.Add( _
                                    Connection:="TEXT;" & BothFilename, _
                                    Destination:=RadkCompareSheet.Cells(6, SufCol))
                        .Name = "Data1"
                        .FieldNames = True
                        .RowNumbers = False
                        .FillAdjacentFormulas = False
                        .PreserveFormatting = True
                        .RefreshOnFileOpen = False
                        .RefreshStyle = Microsoft.Office.Interop.Excel.XlCellInsertionMode.xlOverwriteCells
                        .SavePassword = False
                        .SaveData = True
                        .AdjustColumnWidth = False
                        .RefreshPeriod = 0
                        .TextFilePromptOnRefresh = False
                        .TextFilePlatform = 2
                        .TextFileStartRow = 1
                        .TextFileParseType = Microsoft.Office.Interop.Excel.XlTextParsingType.xlDelimited
                        .TextFileTextQualifier = Microsoft.Office.Interop.Excel.XlTextQualifier.xlTextQualifierDoubleQuote
                        .TextFileConsecutiveDelimiter = False
                        .TextFileTabDelimiter = False
                        .TextFileSemicolonDelimiter = True
                        .TextFileCommaDelimiter = False
                        .TextFileSpaceDelimiter = False
                        .Refresh(BackgroundQuery:=False)
                    End With
                    RadkCompareSheet.QueryTables.Item(1).Delete()
                    Kill(BothFilename)

                    'Insert Formula if fits on sheet
                    If i2I <= 65531 Then
                        ' With a single block, A1 formulas read columns O and P and are filled
                        ' down over the i2I imported rows, ending at row 5 + i2I.
                        RadkCompareSheet.Cells(6, 17).formula = "=ABS(O6-P6)"
                        RadkCompareSheet.Cells(6, 18).formula = "=100*ABS((O6-P6)/O6)"
                        RadkCompareSheet.Cells(6, 19).formula = "=100*ABS((O6-P6)^2/O6)"
                        If i2I > 1 Then RadkCompareSheet.Range(RadkCompareSheet.Cells(6, 17).address & ":" & RadkCompareSheet.Cells(6 + i2I - 1, 19).address).FillDown()
                    Else
                        ' With several blocks, only the last block gets formulas here. Its last
                        ' row is 4 + (i2I + 1) Mod 65531; for 70000 rows that is 4 + 4470 = 4474,
                        ' which equals 6 + 4469 − 1.
                        RadkCompareSheet.Cells(6, SufCol + 6).formular1c1 = "=ABS(RC[-2]-RC[-1])"
                        RadkCompareSheet.Cells(6, SufCol + 7).formular1c1 = "=100*ABS((RC[-3]-RC[-2])/RC[-3])"
                        RadkCompareSheet.Cells(6, SufCol + 8).formular1c1 = "=100*ABS((RC[-4]-RC[-3])^2/RC[-4])"

                        ' Fill-down is needed only when the last block has two or more rows; a
                        ' value of 2 means a single row at row 6.
                        If (i2I + 1) Mod 65531 > 2 Then RadkCompareSheet.Range(RadkCompareSheet.Cells(6, SufCol + 6).address & ":" & RadkCompareSheet.Cells(4 + (i2I + 1) Mod 65531, SufCol + 8).address).FillDown()
                    End If
                End If
                End If
                Exit Sub

ErrorHandler:
                ' The message box and the log get the same text: checkpoint, SheetName, error
                ' description and Erl.
                MsgBox("Error in tarpSession.CreateXLRadkManipulations" & vbCrLf & "Last known checkpoint was " & checkpoint & vbCrLf & " on RadkCompare " & SheetName & vbCrLf & Err.Description & vbCrLf & "at line number " & Erl())
                If Not IsNothing(LogStream) Then
                    LogStream.WriteLine("Error in tarpSession.CreateXLRadkManipulations" & vbCrLf & "Last known checkpoint was " & checkpoint & vbCrLf & " on RadkCompare " & SheetName & vbCrLf & Err.Description & vbCrLf & "at line number " & Erl())
                End If
                ' Sets ErrorEncountered, closes the reader if one was opened and hides the
                ' progress bar. The sheet is left as far as it got.
                ErrorEncountered = True
                If Not IsNothing(InStreamA) Then InStreamA.Close()
                If FormOutput Then
                    Progress.Visible = False
                End If
            End Sub

#End Region 'Methods tarpRadkCompare
        End Class
    End Class
#End Region
#End Region

End Class
