' Reads one text file named by SourceFile and, according to SourceFormat, collects the values of
' SourceParameter into the class arrays NodeList, NodeTypeList and CSVData, plus the TimeSteps
' labels, with counts in NoNodes and NoTimesteps. Each CSVData row belongs to one node or
' conductor and holds its values for successive timesteps joined by commas. One loop reads the
' file line by line and hands each trimmed line to the branch for its format. Each branch
' recognises its own solution and time markers; in most of them the first data line after a marker
' adds a TimeSteps label and resets the row index, so the next block appends to the same rows in
' the same order. After the loop, format-specific passes build the steady-state column for TSS and
' Desktop, expand ESABLK conductor key codes, trim the arrays to their counts and locate the
' steady-state index and the last transient cycle.
Partial Public Class tarpDataSet

    ''' <summary>
    ''' Callers must set SourceFile, SourceFormat, SourceParameter and SheetName first. If the file
    ''' is missing, or SourceFormat or SourceParameter is empty, a message is shown and the method
    ''' returns with the arrays already re-dimensioned and NoTimesteps and NoNodes at zero. SSIndex,
    ''' LastCycleStart and LastCycleEnd are read near the end and are only recomputed when they
    ''' still hold -1. Any runtime error is caught by ErrorHandler, which sets
    ''' ToCSV.ErrorEncountered instead of raising the error to the caller.
    ''' </summary>
    Public Sub GetCSVData()
        Dim oFSO As New Common.FSO2
        Dim sLogFile As Object
        Dim dLastTimeStamp As Date
        Dim sLocation, sSubModelName, sParameterName, sCoord As String
        Dim sLineFromFWH, sDataLine, sLineFromHRL As String
        Dim sCurrentTimeStamp, sLastTimeStamp As String
        Dim sCurrentTransientTimeStamp, sLastTransientTimeStamp As String
        Dim sCurrentIterationTimeStamp, sLastIterationTimeStamp, sMaxIterationTimeStamp As String
        Dim sTransientParameter, sTransientHold, sTempStr As String
        Dim ValidDataSet As ValidData
        ' bizarroList records that the message about a changed node order has already been shown
        ' once in the SINDA85 branch, so later mismatches are searched for silently. bFirstNode
        ' lets ESATBL table rows count only between a NODE header and the next blank line.
        Dim bFoundFTN, bizarroList, bFirstNode As Boolean
        ' lNodeListIndex is the row that the next value of the current timestep is written to. It
        ' goes back to 0 whenever a new timestep is registered, which is how rows line up by
        ' position across timesteps.
        Dim x, lIndex, lNodeListIndex As Long
        ' lTransientArrayRows is an extra row offset used by the ESABLK Q[RAISE] and ESATBL
        ' branches. Rows written under it sit at lNodeListIndex plus the offset. It is folded into
        ' lNodeListIndex at TIMEN and '+' submodel lines, so the next group of rows starts below
        ' the ones already filled.
        Dim j, lNodeDataLength, lTransientArrayRows As Integer
        ' Both counters are Single so that the ratio CurrentBytes / TotalBytes is computed in
        ' floating point for the progress percentage at the bottom of the loop.
        Dim TotalBytes, CurrentBytes As Single
        Dim ShowProgress, iBlockSize As Byte
        Dim goStream As System.IO.StreamReader
        ' sReturn holds the pieces of a data line split on the parameter name. Piece 0 is the text
        ' before the first name, which is why the data loops start at 1 and run to lNodeDataLength
        ' - 1.
        Dim sTmp(), sReturn(), sTmpArray() As String
        ' SubModelKeys holds ESABLK key codes and submodel names in alternating slots, the key at
        ' an index and its name at the next one. SubModelIndex is the last slot filled.
        Dim SubModelKeys() As String
        Dim SubModelIndex As Integer
        Dim sSubModelKeyLine, sNodeList, sLastNodeList, sSearchResult As String
        ' sKeyColumns comes from the ESATBL 'TABLE OUTPUT WITH ZENTS' key list, and sNodeColumns
        ' from the NODE header line. The current table row is only complete when the last entries
        ' of the two lists agree.
        Dim sKeyColumns(), sNodeColumns() As String
        Dim lSubModelData, lNodeColumnCount, lStartPos, lEndPos As Integer
        Dim sTmpCSVStr, sTmpStr2, sTmpStr3 As String
        Dim bHeaderArrayFlag, bTSS, bControlled, bTimeArrayFlag As Boolean
        Dim sAreaMult, sAreaUnits As String
        Dim iNodeCount, iHeatFluxState As Byte
        Dim bFoundAreaUnits, bIsAdiabatic, bIsBoundary, bIsMatrix, bHeatFluxHeader As Boolean
        ' These hold the Desktop LoadQ lists after the loop: node names from the relative node
        ' storage list, scale factors, and average heating values, each split from a comma-joined
        ' string.
        Dim sNodeNames(), sScaleFactors(), sHeatValues() As String
        Dim lNodeCount As Integer
        Dim sCurrentSubtotal As String
        Dim lOmittedNodesCount As Long
        Dim sHRLFile, sSubTotalLabel As String
        Dim bIsNSOLBlock As Boolean
        ' These arrays collect the values of up to three consecutive CALL DA11MC rows in the .hrl
        ' pass. The rows are added together when an assignment line closes the group.
        Dim oCVArray(), oSHFArray(), sParamValue() As String
        Dim lDataIndex As Integer
        Dim dCVMult, dSolar, dAlbedo, dPlanet As Double
        ' sRecordTypeArray holds one '|'-joined attribute list per GFF Record line. sHeatTag and
        ' sHeatElem hold that list split per attribute and per '~' enumeration label, and sResult
        ' holds the values of one data line.
        Dim sRecordTypeArray(), sHeatTag(), sHeatElem(), sResult() As String
        Dim lRecordNumber As Integer
        Dim sNodeName, sFromNode, sToNode, sFromModel, sToModel, sType, sTransientArray As String
        Dim sKeyCode As String

        ' These Desktop accumulators start as "" so that '&' and the comparisons against "" work.
        ' The LoadQ check after the loop also sees "" when no matching section was found.
        Dim sRelativeNodeStorage As String = ""
        Dim sAverageHeating As String = ""
        Dim sScaleFactor As String = ""
        Dim sTimeArray As String = ""

        iNodeCount = 0
        bFoundAreaUnits = False
        sAreaUnits = ""

        ' ValidDataSet decides how much is kept. AllData fills every array. With NodesOnly the row
        ' index is not reset between timesteps, and reading stops at the first data line of the
        ' second timestep after NodeList is cut to NoNodes. With TimestepsOnly, lNodeDataLength is
        ' forced to 0 so no values are parsed, but timestep labels are still counted.
        ValidDataSet = ValidData.AllData
        ' Every log write below checks IsNothing(sLogFile), so while it stays Nothing only the
        ' DebugDataset message boxes report progress.
        sLogFile = Nothing
        ' Initial capacity is 10001 rows and 1001 timestep labels. Node arrays grow by 10000
        ' and TimeSteps by 1000 at the end of each pass.
        ReDim CSVData(10000)
        ReDim NodeList(10000)
        ReDim NodeTypeList(10000)
        ReDim TimeSteps(1000)
        ReDim sTmp(1)
        ' Room for 101 entries. The ESABLK Z-line code grows SubModelKeys by 20 beyond the index
        ' it needs whenever that index passes the upper bound.
        ReDim SubModelKeys(100)
        ' Starting at -1 lets the first increment land on slot 0. The end-of-run key lookup loops
        ' from 0 to SubModelIndex, so it sees nothing when no Z lines were read.
        SubModelIndex = -1

        ' Slot 0 is never filled by a Record line. The first Record line grows the array to upper
        ' bound 1, so GFF record number n reads the slot created by the nth Record line.
        ReDim sRecordTypeArray(0)

        ' From here on, any runtime error jumps to ErrorHandler. That is why sLocation is updated
        ' before each risky step: it is reported as the last known checkpoint, together with the
        ' last line read.
        On Error GoTo ErrorHandler
        Dim sOutput As String = ""

        ' sLocation serves as a breadcrumb. It is overwritten at each milestone and at each
        ' recognised marker, so the error message names the last kind of line that was reached.
        sLocation = "Reading Data and storing for " & SheetName
        If Not IsNothing(sLogFile) Then
            sLogFile.WriteLine(sLocation)
        End If
        If DebugDataset Then MsgBox(sLocation)

        dLastTimeStamp = Now
        ' NoTimesteps and NoNodes are class fields, and they start at zero for every run.
        ' lNodeListIndex is the local row cursor described above.
        NoTimesteps = 0
        NoNodes = 0
        lNodeListIndex = 0
        'set the increment for updating the progress bar.  This corresponds to 5% of the file.
        iBlockSize = 5

        ' The stamps start as "" while the 'last' stamps start as Nothing. In Visual Basic string
        ' comparison Nothing equals "", so the first marker is compared as a change from an empty
        ' stamp.
        sCurrentTimeStamp = ""
        sCurrentTransientTimeStamp = ""
        sCurrentIterationTimeStamp = ""
        sTransientParameter = ""
        bizarroList = False

        'open the tarp file
        sLocation = "Verifying source file exists"
        If Not IsNothing(sLogFile) Then
            sLogFile.WriteLine(sLocation)
        End If
        If DebugDataset Then MsgBox(sLocation)
        'make sure a source file was specified
        If oFSO.FileExists(SourceFile) = False Then
            MsgBox("Dataset File " & SourceFile & " not found for " & SheetName)
            Return
        End If

        If SourceFormat = "" Then
            MsgBox("No SourceFormat defined for " & SheetName)
            Return
        End If
        If SourceParameter = "" Then
            MsgBox("No SourceParameter defined for " & SheetName)
            Return
        End If
        sLocation = "Opening TextStream"
        If Not IsNothing(sLogFile) Then
            sLogFile.WriteLine(sLocation)
        End If
        If DebugDataset Then MsgBox(sLocation)
        ' The file size is the denominator for the progress percentage. CurrentBytes is built from
        ' line lengths as lines are read.
        TotalBytes = oFSO.GetFile(SourceFile).Size
        goStream = New System.IO.StreamReader(SourceFile)
        CurrentBytes = 0
        ShowProgress = 5
        sLocation = "TextStream Opened"
        If Not IsNothing(sLogFile) Then
            sLogFile.WriteLine(sLocation)
        End If
        If DebugDataset Then MsgBox(sLocation)
        sLocation = "Defining Search Character"
        If Not IsNothing(sLogFile) Then
            sLogFile.WriteLine(sLocation)
        End If
        If DebugDataset Then MsgBox(sLocation)
        sParameterName = SourceParameter
        ' For ESABLK and ESATBL, 'Q' becomes the Like pattern 'Q[RAISE]', which matches QR, QA,
        ' QI, QS or QE. Data-line tests therefore accept any of these two-letter labels. Where the
        ' exact text is needed, the branches temporarily swap in the line's own first two
        ' characters.
        If (SourceFormat = "ESABLK" Or SourceFormat = "ESATBL") And sParameterName = "Q" Then
            sParameterName = "Q[RAISE]"
        End If
        ' Likewise 'G[LR]' matches both GL and GR conductor labels in ESABLK block output. The
        ' conductor branch below sets sCoord to L for GL lines and R for the others.
        If SourceFormat = "ESABLK" And sParameterName = "G" Then
            sParameterName = "G[LR]"
        End If
        sTmp(0) = SourceParameter
        sTmp(1) = "="

        sLocation = "Entering Main Loop"
        If Not IsNothing(sLogFile) Then
            sLogFile.WriteLine(sLocation)
        End If
        If DebugDataset Then MsgBox(sLocation)
        ' One pass over the file. Inner branches may call ReadLine themselves to consume header or
        ' continuation lines, so CurrentBytes is updated in those places too.
        Do
            ' ReadLine returns Nothing at end of file, which is the only normal exit from this
            ' loop apart from the NodesOnly early stops.
            sLineFromFWH = goStream.ReadLine

            ' sDataLine keeps the untrimmed text, because the ESATBL NODE header test depends on
            ' the leading spaces that the Trim below removes.
            sDataLine = sLineFromFWH

            If IsNothing(sLineFromFWH) Then
                Exit Do
            Else
                ' Adding 2 counts a two-character line ending for each line. With one-character
                ' endings the estimate runs ahead of the true position, which only affects the
                ' progress value.
                CurrentBytes += sLineFromFWH.Length + 2

                sLineFromFWH = sLineFromFWH.Trim

                ' A blank line ends an ESATBL table block by clearing bFirstNode. Blank lines are
                ' otherwise skipped by every format branch.
                If sLineFromFWH = "" Then
                    bFirstNode = False
                Else
                    ' SINDA85 output: marker lines set the solution type (SS or TR), the submodel
                    ' prefix and the entity class letter in sCoord. PROBLEM TIME lines register
                    ' timesteps, and parameter lines carry several 'name= value' pairs each.
                    If SourceFormat = "SINDA85" Then
                        If sLineFromFWH Like "SUBMODEL NAME =*" Then
                            sLocation = "Found Submodel Name"
                            If DebugDataset Then MsgBox(sLocation)
                            ' The submodel name is the text after the first '=' and becomes the
                            ' prefix of every node name written later, as 'SUBMODEL.node'.
                            sSubModelName = sLineFromFWH.Substring(sLineFromFWH.IndexOf("=") + 1).Trim
                        ElseIf sLineFromFWH = "STDSTL" Or sLineFromFWH = "FASTIC" Then
                            sLocation = "Found Steady Solution"
                            If DebugDataset Then MsgBox(sLocation)
                            sLastTimeStamp = sCurrentTimeStamp
                            sCurrentTimeStamp = "SS"
                        ElseIf sLineFromFWH = "FWDBCK" Then
                            sLocation = "Found Transient Solution"
                            If DebugDataset Then MsgBox(sLocation)
                            sLastTimeStamp = sCurrentTimeStamp
                            sCurrentTimeStamp = "TR"
                        ElseIf sLineFromFWH Like "DIFFUSION NODES*" Then
                            sCoord = "D"
                        ElseIf sLineFromFWH Like "ARITHMETIC NODES*" Then
                            sCoord = "A"
                        ElseIf sLineFromFWH Like "BOUNDARY NODES*" Then
                            sCoord = "B"
                        ElseIf sLineFromFWH Like "HEATER NODES*" Then
                            sCoord = "H"
                        ElseIf sLineFromFWH Like "LINEAR CONDUCTORS*" Then
                            sCoord = "L"
                        ElseIf sLineFromFWH Like "RADIATIVE CONDUCTORS*" Then
                            sCoord = "R"
                        ElseIf sLineFromFWH Like "RADIATION CONDUCTORS*" Then
                            sCoord = "R"
                        ElseIf sLineFromFWH Like "PROBLEM TIME*" Then
                            sLocation = "Found Problem Time"
                            If IsNothing(sCurrentTimeStamp) Then
                                sCurrentTimeStamp = "Initial"
                            End If
                            If sCurrentTimeStamp = "" Then
                                sCurrentTimeStamp = "Initial"
                            End If
                            If DebugDataset Then MsgBox(sLocation)
                            If sCurrentTimeStamp = "TR" Then
                                sLastTransientTimeStamp = sCurrentTransientTimeStamp
                                ' The time is the text after the first '=' up to one character
                                ' before 'VS.'. For example, ' 100.0 VS. ...' gives '100.0'. A
                                ' time line without 'VS.' makes Substring fail, and the error
                                ' handler reports it.
                                sCurrentTransientTimeStamp = sLineFromFWH.Substring(sLineFromFWH.IndexOf("=") + 1)
                                sCurrentTransientTimeStamp = sCurrentTransientTimeStamp.Substring(0, sCurrentTransientTimeStamp.IndexOf("VS.") - 1).Trim
                            End If
                            ' A change of solution type always starts a new timestep. The branches
                            ' below handle repeated time lines within the same solution.
                            If sCurrentTimeStamp <> sLastTimeStamp Then
                                ' If no row has been written since the last label (lNodeListIndex
                                ' still 0), that label had no data, so NoTimesteps steps back one
                                ' and the new label overwrites it. For example, Initial followed
                                ' directly by SS leaves just 'SS' at index 0.
                                If lNodeListIndex = 0 And NoTimesteps > 0 Then
                                    NoTimesteps = NoTimesteps - 1
                                End If
                                If sCurrentTimeStamp = "SS" Then
                                    TimeSteps(NoTimesteps) = sCurrentTimeStamp
                                Else
                                    If sCurrentTimeStamp = "Initial" Then
                                        TimeSteps(NoTimesteps) = "Initial"
                                        sLastTimeStamp = "Initial"
                                    Else
                                        TimeSteps(NoTimesteps) = sCurrentTransientTimeStamp
                                    End If

                                End If
                                NoTimesteps += 1
                                ' A time line repeated within this solution, as at a page
                                ' split, then compares the time or iteration count below.
                                sLastTimeStamp = sCurrentTimeStamp
                                ' When the second label is added, the rows written under the first
                                ' one are counted. That count becomes NoNodes, so the first
                                ' timestep fixes the number of rows.
                                If NoTimesteps = 2 Then
                                    NoNodes = lNodeListIndex
                                End If
                                ' Resetting the row cursor makes the next block write to rows 0,
                                ' 1, 2 and so on again, appending by position to the rows created
                                ' in the first block.
                                If ValidDataSet <> ValidData.NodesOnly Then
                                    lNodeListIndex = 0
                                End If
                            Else
                                ' Within a steady solution, a new timestep is only registered when
                                ' the iteration count has changed since the previous NUMBER OF
                                ' ITERATIONS line. The same empty-label step-back applies.
                                If sCurrentTimeStamp = "SS" Then
                                    If sCurrentIterationTimeStamp <> sLastIterationTimeStamp Then
                                        If lNodeListIndex = 0 And NoTimesteps > 0 Then
                                            NoTimesteps = NoTimesteps - 1
                                        End If
                                        TimeSteps(NoTimesteps) = sCurrentTimeStamp
                                        NoTimesteps += 1
                                        If NoTimesteps = 2 Then
                                            NoNodes = lNodeListIndex
                                        End If
                                        If ValidDataSet <> ValidData.NodesOnly Then
                                            lNodeListIndex = 0
                                        End If
                                    End If
                                Else
                                    If sCurrentTimeStamp = "TR" Then
                                        ' Within a transient solution, a repeated PROBLEM TIME
                                        ' line with the same time, as at a page break, adds no
                                        ' timestep. Only a new time value does.
                                        If sCurrentTransientTimeStamp <> sLastTransientTimeStamp Then
                                            If lNodeListIndex = 0 And NoTimesteps > 0 Then
                                                NoTimesteps = NoTimesteps - 1
                                            End If
                                            TimeSteps(NoTimesteps) = sCurrentTransientTimeStamp
                                            NoTimesteps += 1
                                            If NoTimesteps = 2 Then
                                                NoNodes = lNodeListIndex
                                            End If
                                            If ValidDataSet <> ValidData.NodesOnly Then
                                                lNodeListIndex = 0
                                            End If
                                        End If
                                    End If
                                End If
                            End If
                        ElseIf sLineFromFWH Like "NUMBER OF ITERATIONS*" Then
                            sLocation = "Found Iteration Count"
                            If DebugDataset Then MsgBox(sLocation)
                            sLastIterationTimeStamp = sCurrentIterationTimeStamp
                            sCurrentIterationTimeStamp = sLineFromFWH.Substring(sLineFromFWH.IndexOf("=") + 1)
                            sCurrentIterationTimeStamp = sCurrentIterationTimeStamp.Substring(0, sCurrentIterationTimeStamp.IndexOf("VS.") - 1).Trim
                            ' The maximum is taken from 7 characters past the start of 'NLOOP',
                            ' which skips the five letters of the word and two further characters.
                            sMaxIterationTimeStamp = sLineFromFWH.Substring(sLineFromFWH.IndexOf("NLOOP") + 7).Trim
                            If IsNumeric(sMaxIterationTimeStamp) AndAlso IsNumeric(sCurrentIterationTimeStamp) Then
                                ' Reaching the maximum iteration count is treated as
                                ' non-convergence. The warning collects in sOutput, which sets
                                ' ToCSV.ErrorEncountered after the run and is written to the log
                                ' when one is open.
                                If CLng(sCurrentIterationTimeStamp) = CLng(sMaxIterationTimeStamp) Then
                                    sOutput = sOutput & vbCrLf & "Solution did not converge at " & sCurrentTransientTimeStamp & " for Submodel " & sSubModelName
                                End If
                            End If
                        ElseIf sLineFromFWH Like sParameterName & "######=[- ]*" OrElse
                            sLineFromFWH Like sParameterName & " #####=[- ]*" OrElse
                            sLineFromFWH Like sParameterName & "  ####=[- ]*" OrElse
                            sLineFromFWH Like sParameterName & "   ###=[- ]*" OrElse
                            sLineFromFWH Like sParameterName & "    ##=[- ]*" OrElse
                            sLineFromFWH Like sParameterName & "     #=[- ]*" Then
                            If DebugDataset And (sLocation <> "Found Data Line") Then MsgBox("Found Data Line")
                            sLocation = "Found Data Line"
                            ' The line is split on the parameter name, giving one piece per
                            ' 'number= value' pair from index 1 on. lNodeDataLength receives the
                            ' number of pieces and bounds the loop below.
                            If ValidDataSet <> ValidData.TimestepsOnly AndAlso ValidDataSet <> ValidData.NodesOnly Then
                                sReturn = ParseString(sLineFromFWH, sParameterName, lNodeDataLength, True)
                            Else
                                If ValidDataSet = ValidData.NodesOnly And NoTimesteps = 1 Then
                                    sReturn = ParseString(sLineFromFWH, sParameterName, lNodeDataLength, True)
                                ElseIf ValidDataSet = ValidData.NodesOnly And NoTimesteps > 1 Then
                                    ReDim Preserve NodeList(NoNodes - 1)
                                    Exit Do
                                Else
                                    ' With TimestepsOnly, a zero length skips the value loop, but
                                    ' the timestep bookkeeping above has already counted the
                                    ' block.
                                    lNodeDataLength = 0
                                End If
                            End If

                            ' In the first timestep each pair creates a row: the name is the
                            ' submodel, a dot and the trimmed text before '=', and the value is
                            ' the trimmed text after it.
                            For x = 1 To lNodeDataLength - 1
                                If NoTimesteps = 1 Then
                                    NodeList(lNodeListIndex) = IIf(sCoord = "R", "", "") & sSubModelName & "." & sReturn(x).Substring(0, sReturn(x).IndexOf("=")).Trim
                                    NodeTypeList(lNodeListIndex) = sCoord
                                    CSVData(lNodeListIndex) = sReturn(x).Substring(sReturn(x).IndexOf("=") + 1).Trim
                                    lNodeListIndex += 1
                                Else
                                    ' In later timesteps the row at the cursor is expected to
                                    ' carry the same name. If it does, the value is appended after
                                    ' a comma and the cursor moves on.
                                    If NodeList(lNodeListIndex) = IIf(sCoord = "R", "", "") & sSubModelName & "." & sReturn(x).Substring(0, sReturn(x).IndexOf("=")).Trim Then
                                        CSVData(lNodeListIndex) &= "," & sReturn(x).Substring(sReturn(x).IndexOf("=") + 1).Trim
                                        lNodeListIndex += 1
                                    Else
                                        'This means that the returned results are no longer uniform.  In the past, this lead to
                                        'an error or lost data.  Now we'll instead try to figure out where in the array to write it to make
                                        'everything match up again.  Try to match on the NodeList...
                                        If bizarroList = False Then
                                            MsgBox("Non Uniform output detected (i.e. the order of nodes/submodels has" & vbCrLf & "changed from previous timesteps.  Attempting to correlate...")
                                            bizarroList = True
                                        End If
                                        ' On a mismatch, NodeList is searched from row 0 until the
                                        ' name is found or an empty entry ends the filled rows. A
                                        ' hit appends the value there and resumes the cursor just
                                        ' after that row.
                                        lNodeListIndex = -1
                                        For lIndex = 0 To NodeList.GetUpperBound(0)
                                            'Don't actually have to find a match on the NodeList (since we can't) but we will try at least once before giving up.
                                            If NodeList(lIndex) = IIf(sCoord = "R", "", "") & sSubModelName & "." & sReturn(x).Substring(0, sReturn(x).IndexOf("=")).Trim Then

                                                CSVData(lIndex) &= "," & sReturn(x).Substring(sReturn(x).IndexOf("=") + 1).Trim
                                                lNodeListIndex = lIndex + 1
                                                Exit For
                                            Else
                                                If Trim(NodeList(lIndex)) = "" Then
                                                    Exit For
                                                End If
                                            End If
                                        Next
                                        ' A cursor still at -1 means the name never appeared in
                                        ' the first timestep, so its value has no row. The message
                                        ' names the missing node before execution halts.
                                        If lNodeListIndex = -1 Then
                                            MsgBox("Error: Node " & sSubModelName & "." & sReturn(x).Substring(0, sReturn(x).IndexOf("=")).Trim & " has not been found in previous output timesteps")
                                            Stop
                                        End If
                                    End If
                                End If
                            Next
                        End If
                    ElseIf SourceFormat = "SINDA/G" Then
                        If sLineFromFWH Like "*SCROUT*REQUIRES*" Or
                            sLineFromFWH Like "*SNDSNR*REQUIRES*" Or
                            sLineFromFWH Like "*STDSTL*REQUIRES*" Or
                            sLineFromFWH Like "*STDSTS*REQUIRES*" Or
                            sLineFromFWH Like "*SNHOSS*REQUIRES*" Or
                            sLineFromFWH Like "*SNHOSD*REQUIRES*" Or
                            sLineFromFWH Like "*SHSOSS*REQUIRES*" Or
                            sLineFromFWH Like "*SSSPM*REQUIRES*" Or
                            sLineFromFWH Like "*SNSOR*REQUIRES*" Or
                            sLineFromFWH Like "*SNSOR1*REQUIRES*" Then
                            sLocation = "Found Steady Solution"
                            If DebugDataset Then MsgBox(sLocation)
                            sLastTimeStamp = sCurrentTimeStamp
                            sCurrentTimeStamp = "SS"
                            ' bFoundFTN is set by solution, TIME and LOOPCT lines and cleared by
                            ' the first data line that checks it. Only the first parameter line
                            ' after such a marker can register a timestep.
                            bFoundFTN = True
                        ElseIf sLineFromFWH Like "*SNFRDL*REQUIRES*" Or
                            sLineFromFWH Like "*SNFRDS*REQUIRES*" Or
                            sLineFromFWH Like "*FWDBKL*REQUIRES*" Or
                            sLineFromFWH Like "*FWDBKS*REQUIRES*" Or
                            sLineFromFWH Like "*FWDBCK*REQUIRES*" Or
                            sLineFromFWH Like "*FWBKCD*REQUIRES*" Or
                            sLineFromFWH Like "*ATSFBK*REQUIRES*" Or
                            sLineFromFWH Like "*SNDUFR*REQUIRES*" Or
                            sLineFromFWH Like "*ATSDUF*REQUIRES*" Or
                            sLineFromFWH Like "*SNADE*REQUIRES*" Or
                            sLineFromFWH Like "*SNTSM*REQUIRES*" Or
                            sLineFromFWH Like "*SNTSM3*REQUIRES*" Or
                            sLineFromFWH Like "*SNTSM1*REQUIRES*" Or
                            sLineFromFWH Like "*SNTSM4*REQUIRES*" Or
                            sLineFromFWH Like "*TRSPM*REQUIRES*" Then
                            sLocation = "Found Transient Solution"
                            If DebugDataset Then MsgBox(sLocation)
                            sLastTimeStamp = sCurrentTimeStamp
                            sCurrentTimeStamp = "TR"
                            bFoundFTN = True
                        ElseIf sLineFromFWH Like "TIME=*" Or sLineFromFWH Like "TIME =*" Then
                            sLocation = "Found Problem Time"
                            If DebugDataset Then MsgBox(sLocation)
                            If sCurrentTimeStamp = "TR" Then
                                sTransientHold = sLastTransientTimeStamp
                                sLastTransientTimeStamp = sCurrentTransientTimeStamp
                                sCurrentTransientTimeStamp = sLineFromFWH.Substring(sLineFromFWH.IndexOf("=") + 1)
                                ' The time runs from the second character after '=' up to the
                                ' first comma. For example, ' 1.0000E+02, ...' has its comma at
                                ' index 11, and Substring(1, 10) gives '1.0000E+02'. A time line
                                ' without a comma makes Substring fail.
                                sCurrentTransientTimeStamp = sCurrentTransientTimeStamp.Substring(1, sCurrentTransientTimeStamp.IndexOf(",") - 1).Trim
                                ' When the new time equals the value it just replaced and a marker
                                ' is pending, the earlier 'last' value held in sTransientHold is
                                ' put back. The shift of stamps is then undone for a repeated time
                                ' line.
                                If bFoundFTN And (sCurrentTransientTimeStamp = sLastTransientTimeStamp) Then
                                    sLastTransientTimeStamp = sTransientHold
                                End If
                            End If
                            bFoundFTN = True
                        ElseIf sLineFromFWH Like "*NLOOP =*" Then
                            sLocation = "Found Iteration Max"
                            If DebugDataset Then MsgBox(sLocation)
                            sMaxIterationTimeStamp = sLineFromFWH.Substring(sLineFromFWH.IndexOf("=") + 1).Trim
                        ElseIf sLineFromFWH Like "LOOPCT=*" Then
                            sLocation = "Found Iteration Count"
                            If DebugDataset Then MsgBox(sLocation)
                            sTransientHold = sLastIterationTimeStamp
                            sLastIterationTimeStamp = sCurrentIterationTimeStamp
                            sCurrentIterationTimeStamp = sLineFromFWH.Substring(sLineFromFWH.IndexOf("=") + 1)
                            sCurrentIterationTimeStamp = sCurrentIterationTimeStamp.Substring(1, sCurrentIterationTimeStamp.IndexOf(",") - 1).Trim
                            If bFoundFTN And (sCurrentIterationTimeStamp = sLastIterationTimeStamp) Then
                                sLastIterationTimeStamp = sTransientHold
                            End If
                            bFoundFTN = True
                            ' A count equal to the limit adds a non-convergence warning. It names
                            ' the current transient time, which stays whatever the last TIME line
                            ' set, even during a steady run.
                            If IsNumeric(sMaxIterationTimeStamp) AndAlso IsNumeric(sCurrentIterationTimeStamp) Then
                                If CLng(sCurrentIterationTimeStamp) = CLng(sMaxIterationTimeStamp) Then
                                    sOutput = sOutput & vbCrLf & "Solution did not converge at " & sCurrentTransientTimeStamp
                                End If
                            End If
                        ElseIf sLineFromFWH Like sParameterName & "####### =*" OrElse
                            sLineFromFWH Like sParameterName & " ###### =*" OrElse
                            sLineFromFWH Like sParameterName & "  ##### =*" OrElse
                            sLineFromFWH Like sParameterName & "   #### =*" OrElse
                            sLineFromFWH Like sParameterName & "    ### =*" OrElse
                            sLineFromFWH Like sParameterName & "     ## =*" OrElse
                            sLineFromFWH Like sParameterName & "      # =*" OrElse
                            sLineFromFWH Like sParameterName & "#######=*" OrElse
                            sLineFromFWH Like sParameterName & " ######=*" OrElse
                            sLineFromFWH Like sParameterName & "  #####=*" OrElse
                            sLineFromFWH Like sParameterName & "   ####=*" OrElse
                            sLineFromFWH Like sParameterName & "    ###=*" OrElse
                            sLineFromFWH Like sParameterName & "     ##=*" OrElse
                            sLineFromFWH Like sParameterName & "      #=*" OrElse
                            sLineFromFWH Like sParameterName & "########=*" OrElse
                            sLineFromFWH Like sParameterName & "[ -]#######=*" OrElse
                            sLineFromFWH Like sParameterName & " [ -]######=*" OrElse
                            sLineFromFWH Like sParameterName & "  [ -]#####=*" OrElse
                            sLineFromFWH Like sParameterName & "   [ -]####=*" OrElse
                            sLineFromFWH Like sParameterName & "    [ -]###=*" OrElse
                            sLineFromFWH Like sParameterName & "     [ -]##=*" OrElse
                            sLineFromFWH Like sParameterName & "      [ -]#=*" Then
                            If DebugDataset And (sLocation <> "Found Data Line") Then MsgBox("Found Data Line")
                            sLocation = "Found Data Line"
                            ' Only an armed data line checks for a new timestep. Later parameter
                            ' lines of the same block go straight to parsing and append by
                            ' position.
                            If bFoundFTN Then
                                ' A change of solution type registers a timestep and records all
                                ' three current stamps as 'last'. The steady and transient checks
                                ' that follow then compare against the values at this
                                ' registration.
                                If sCurrentTimeStamp <> sLastTimeStamp Then
                                    sLastTimeStamp = sCurrentTimeStamp
                                    sLastIterationTimeStamp = sCurrentIterationTimeStamp
                                    sLastTransientTimeStamp = sCurrentTransientTimeStamp
                                    If sCurrentTimeStamp = "SS" Then
                                        TimeSteps(NoTimesteps) = sCurrentTimeStamp
                                    Else
                                        TimeSteps(NoTimesteps) = sCurrentTransientTimeStamp
                                    End If
                                    NoTimesteps += 1
                                    If NoTimesteps = 2 Then
                                        NoNodes = lNodeListIndex
                                    End If
                                    If ValidDataSet <> ValidData.NodesOnly Then
                                        lNodeListIndex = 0
                                    End If
                                    bFoundFTN = False
                                Else
                                    ' Within the same solution type, steady blocks need a new
                                    ' iteration count and transient blocks a new time before a
                                    ' label is added. The marker is disarmed either way.
                                    If sCurrentTimeStamp = "SS" Then
                                        If (sCurrentIterationTimeStamp <> sLastIterationTimeStamp) Then
                                            sLastIterationTimeStamp = sCurrentIterationTimeStamp

                                            TimeSteps(NoTimesteps) = sCurrentTimeStamp
                                            NoTimesteps += 1
                                            If NoTimesteps = 2 Then
                                                NoNodes = lNodeListIndex
                                            End If
                                            If ValidDataSet <> ValidData.NodesOnly Then
                                                lNodeListIndex = 0
                                            End If
                                        End If
                                        bFoundFTN = False
                                    ElseIf sCurrentTimeStamp = "TR" Then
                                        If (sCurrentTransientTimeStamp <> sLastTransientTimeStamp) Then
                                            sLastTransientTimeStamp = sCurrentTransientTimeStamp
                                            TimeSteps(NoTimesteps) = sCurrentTransientTimeStamp
                                            NoTimesteps += 1
                                            If NoTimesteps = 2 Then
                                                NoNodes = lNodeListIndex
                                            End If
                                            If ValidDataSet <> ValidData.NodesOnly Then
                                                lNodeListIndex = 0
                                            End If
                                        End If
                                        bFoundFTN = False
                                    End If
                                End If
                            End If

                            If ValidDataSet <> ValidData.TimestepsOnly AndAlso ValidDataSet <> ValidData.NodesOnly Then
                                sReturn = ParseString(sLineFromFWH, sParameterName, lNodeDataLength, True)
                            Else
                                If ValidDataSet = ValidData.NodesOnly And NoTimesteps = 1 Then
                                    sReturn = ParseString(sLineFromFWH, sParameterName, lNodeDataLength, True)
                                ElseIf ValidDataSet = ValidData.NodesOnly And NoTimesteps > 1 Then
                                    ReDim Preserve NodeList(NoNodes - 1)
                                    Exit Do
                                Else
                                    lNodeDataLength = 0
                                End If
                            End If
                            ' Unlike SINDA85, the name is the bare text before '=' with no
                            ' submodel prefix, and later timesteps append by position without
                            ' checking the name.
                            For x = 1 To lNodeDataLength - 1
                                If NoTimesteps = 1 Then
                                    NodeList(lNodeListIndex) = sReturn(x).Substring(0, sReturn(x).IndexOf("=")).Trim
                                    ' For the conductor parameter G, a leading minus in the name
                                    ' marks the row as radiative (R), and anything else as linear
                                    ' (L). NodeTypeList is filled only for G here.
                                    If SourceParameter = "G" Then
                                        If NodeList(lNodeListIndex) Like "[-]*" Then
                                            NodeTypeList(lNodeListIndex) = "R"
                                        Else
                                            NodeTypeList(lNodeListIndex) = "L"
                                        End If
                                    End If
                                    ' The minus sign is then removed for every parameter, so '-12'
                                    ' is stored as '12' with type R when the parameter is G.
                                    If NodeList(lNodeListIndex).Substring(0, 1) = "-" Then
                                        NodeList(lNodeListIndex) = NodeList(lNodeListIndex).Substring(1)
                                    End If

                                    CSVData(lNodeListIndex) = sReturn(x).Substring(sReturn(x).IndexOf("=") + 1).Trim
                                    lNodeListIndex += 1
                                Else
                                    CSVData(lNodeListIndex) &= "," & sReturn(x).Substring(sReturn(x).IndexOf("=") + 1).Trim
                                    lNodeListIndex += 1
                                End If
                            Next
                        End If

                    ElseIf SourceFormat = "ESABLK" Then
                        If sLineFromFWH Like "*SOLVIT*" Then
                            sLastTimeStamp = sCurrentTimeStamp
                            sCurrentTimeStamp = "SS"
                            bFoundFTN = True
                        ElseIf sLineFromFWH Like "*SLFWBK*" Then
                            sLastTimeStamp = sCurrentTimeStamp
                            sCurrentTimeStamp = "TR"
                            bFoundFTN = True
                            ' A line holding both the SLFWBK routine name and a TIMEN value is
                            ' handled here, because the outer ElseIf for TIMEN is not reached once
                            ' the SLFWBK test has matched.
                            If sLineFromFWH Like "TIMEN =*" Then
                                If sCurrentTimeStamp = "TR" Then
                                    sLastTransientTimeStamp = sCurrentTransientTimeStamp
                                    sCurrentTransientTimeStamp = sLineFromFWH.Substring(sLineFromFWH.IndexOf("=") + 1).Trim
                                    ' A time followed by more text is cut at the first space so
                                    ' that only the number remains.
                                    If Not IsNumeric(sCurrentTransientTimeStamp) Then
                                        sCurrentTransientTimeStamp = sCurrentTransientTimeStamp.Substring(0, sCurrentTransientTimeStamp.IndexOf(" "))
                                    End If
                                    ' Folding the offset into the cursor moves the next group of Q
                                    ' rows below those already filled, and the offset restarts at
                                    ' 0 for the new group.
                                    lNodeListIndex += lTransientArrayRows
                                    lTransientArrayRows = 0
                                End If
                            End If
                        ElseIf sLineFromFWH Like "TIMEN =*" Then
                            If sCurrentTimeStamp = "TR" Then
                                sLastTransientTimeStamp = sCurrentTransientTimeStamp
                                sCurrentTransientTimeStamp = sLineFromFWH.Substring(sLineFromFWH.IndexOf("=") + 1).Trim
                                lNodeListIndex += lTransientArrayRows
                                lTransientArrayRows = 0
                            End If
                            bFoundFTN = True
                            ' A TIMEN line met before any solution marker starts a transient
                            ' solution. It clears sLastTimeStamp so the next data line sees a type
                            ' change.
                            If sCurrentTimeStamp = "" Then
                                sCurrentTimeStamp = "TR"
                                sLastTimeStamp = ""
                            End If
                        ElseIf sLineFromFWH.ToUpper Like "+[A-Z]*" Then
                            sSubModelName = sLineFromFWH.Substring(1)
                            If sParameterName = "Q[RAISE]" Then
                                lNodeListIndex += lTransientArrayRows
                            End If
                            sTransientParameter = ""
                        ElseIf sLineFromFWH Like "BLOCK OUTPUT WITH ZENTS*" Then
                            sSubModelKeyLine = sLineFromFWH.Substring(sLineFromFWH.IndexOf("'"))
                            sSubModelKeyLine = sSubModelKeyLine.Substring(0, sSubModelKeyLine.Length - 2)
                        ElseIf sLineFromFWH Like "VALUES FOR ENTITY Q*" Then
                            If sParameterName = "Q[RAISE]" Then
                                lTransientArrayRows = 0
                            End If
                            If sTransientParameter = "" Then
                                ' Only the first component's two-letter label is kept, for example
                                ' QS from 'VALUES FOR ENTITY QS ...'. Later timesteps append a new
                                ' column for that component and add the others into it.
                                sTransientParameter = sLineFromFWH.Trim.Substring(sLineFromFWH.Trim.IndexOf("Q"), 2)
                            End If
                        ElseIf sLineFromFWH Like sParameterName & "#* = *" OrElse
                            sLineFromFWH Like sParameterName & " #* = *" OrElse
                            sLineFromFWH Like sParameterName & "  #* = *" OrElse
                            sLineFromFWH Like sParameterName & "   #* = *" OrElse
                            sLineFromFWH Like sParameterName & "    #* = *" OrElse
                            sLineFromFWH Like sParameterName & "     #* = *" OrElse
                            sLineFromFWH Like sParameterName & "      #* = *" OrElse
                            sLineFromFWH Like sParameterName & "       #* = *" Then
                            If ValidDataSet <> ValidData.TimestepsOnly AndAlso ValidDataSet <> ValidData.NodesOnly Then
                                ' ParseString must split on the literal label, not on the pattern.
                                ' The line's own first two characters (for example 'QS') are
                                ' swapped in for the call, and the pattern is restored afterwards.
                                If sParameterName = "Q[RAISE]" Then
                                    sParameterName = sLineFromFWH.Trim.Substring(0, 2)
                                    sReturn = ParseString(sLineFromFWH, sParameterName, lNodeDataLength, True)
                                    sParameterName = "Q[RAISE]"
                                Else
                                    sReturn = ParseString(sLineFromFWH, sParameterName, lNodeDataLength, True)
                                End If
                            Else
                                If ValidDataSet = ValidData.NodesOnly And NoTimesteps = 1 Then
                                    If sParameterName = "Q[RAISE]" Then
                                        sParameterName = sLineFromFWH.Trim.Substring(0, 2)
                                        sReturn = ParseString(sLineFromFWH, sParameterName, lNodeDataLength, True)
                                        sParameterName = "Q[RAISE]"
                                    Else
                                        sReturn = ParseString(sLineFromFWH, sParameterName, lNodeDataLength, True)
                                    End If
                                ElseIf ValidDataSet = ValidData.NodesOnly And NoTimesteps > 1 Then
                                    ReDim Preserve NodeList(NoNodes - 1)
                                    Exit Do
                                Else
                                    lNodeDataLength = 0
                                End If
                            End If

                            ' The timestep check follows the parse here, but the rows for this
                            ' line are written after it, so they use the cursor as reset by a new
                            ' label.
                            If bFoundFTN Then
                                If sCurrentTimeStamp <> sLastTimeStamp Then
                                    sLastTimeStamp = sCurrentTimeStamp
                                    sLastIterationTimeStamp = sCurrentIterationTimeStamp
                                    sLastTransientTimeStamp = sCurrentTransientTimeStamp
                                    If sCurrentTimeStamp = "SS" Then
                                        TimeSteps(NoTimesteps) = sCurrentTimeStamp
                                    Else
                                        TimeSteps(NoTimesteps) = sCurrentTransientTimeStamp
                                    End If
                                    NoTimesteps += 1
                                    If NoTimesteps = 2 Then
                                        NoNodes = lNodeListIndex
                                    End If
                                    If ValidDataSet <> ValidData.NodesOnly Then
                                        lNodeListIndex = 0
                                    End If
                                    bFoundFTN = False
                                Else
                                    If sCurrentTimeStamp = "SS" Then
                                        If (sCurrentIterationTimeStamp <> sLastIterationTimeStamp) Then
                                            sLastIterationTimeStamp = sCurrentIterationTimeStamp
                                            TimeSteps(NoTimesteps) = sCurrentTimeStamp
                                            NoTimesteps += 1
                                            If NoTimesteps = 2 Then
                                                NoNodes = lNodeListIndex
                                            End If
                                            If ValidDataSet <> ValidData.NodesOnly Then
                                                lNodeListIndex = 0
                                            End If
                                        End If
                                        bFoundFTN = False
                                    ElseIf sCurrentTimeStamp = "TR" Then
                                        sLastTransientTimeStamp = sCurrentTransientTimeStamp
                                        TimeSteps(NoTimesteps) = sCurrentTransientTimeStamp
                                        NoTimesteps += 1
                                        If NoTimesteps = 2 Then
                                            NoNodes = lNodeListIndex
                                        End If
                                        If ValidDataSet <> ValidData.NodesOnly Then
                                            lNodeListIndex = 0
                                        End If
                                        bFoundFTN = False
                                    End If
                                End If
                            End If

                            For x = 1 To lNodeDataLength - 1
                                If NoTimesteps = 1 Then
                                    ' The name drops the character just before '=', which is the
                                    ' space of ' = ', and is trimmed.
                                    NodeList(lNodeListIndex + lTransientArrayRows) = sReturn(x).Substring(0, sReturn(x).IndexOf("=") - 1).Trim
                                    If sParameterName = "Q[RAISE]" Then
                                        ' In the first timestep under Q[RAISE], the first
                                        ' component fills an empty row. Later components landing
                                        ' on the same row add their value to it. For example, QS
                                        ' 3.0 then QA 1.5 leave '4.5'.
                                        If CSVData(lNodeListIndex + lTransientArrayRows) = "" Then
                                            CSVData(lNodeListIndex + lTransientArrayRows) = sReturn(x).Substring(sReturn(x).IndexOf("=") + 1).Trim
                                            lTransientArrayRows += 1
                                        Else
                                            If Not IsNumeric(sReturn(x).Substring(sReturn(x).IndexOf("=") + 1).Trim) Then
                                                MsgBox("Non Numeric value detected in Output..." & sReturn(x).Substring(sReturn(x).IndexOf("=") + 1).Trim)
                                            Else
                                                sTempStr = CSVData(lNodeListIndex + lTransientArrayRows)
                                                CSVData(lNodeListIndex + lTransientArrayRows) = (CSng(sTempStr) + CSng(sReturn(x).Substring(sReturn(x).IndexOf("=") + 1))).ToString
                                                lTransientArrayRows += 1
                                            End If
                                        End If
                                    Else
                                        ' Other parameters write one row per pair at the cursor
                                        ' and advance it. lTransientArrayRows is not used for
                                        ' them.
                                        CSVData(lNodeListIndex) = sReturn(x).Substring(sReturn(x).IndexOf("=") + 1).Trim
                                        lNodeListIndex += 1
                                    End If
                                Else
                                    If sParameterName = "Q[RAISE]" Then
                                        ' In later timesteps, the first component (the label
                                        ' stored in sTransientParameter) opens a new
                                        ' comma-separated value on each row. The other components
                                        ' are added into that last value.
                                        If sLineFromFWH.Trim.Substring(0, 2) = sTransientParameter Then
                                            CSVData(lNodeListIndex + lTransientArrayRows) &= "," & sReturn(x).Substring(sReturn(x).IndexOf("=") + 1).Trim
                                            lTransientArrayRows += 1
                                        Else
                                            If Not IsNumeric(sReturn(x).Substring(sReturn(x).IndexOf("=") + 1).Trim) Then
                                                MsgBox("Non Numeric value detected in Output..." & sReturn(x).Substring(sReturn(x).IndexOf("=") + 1).Trim)
                                            Else
                                                ' The last value is the text after the last comma;
                                                ' InStrRev returns a 1-based position, which is the
                                                ' 0-based start just after the comma. For example,
                                                ' '4.5,2.0' plus QA 0.5 gives '4.5,2.5'. A row with
                                                ' no comma is treated as a single value.
                                                sTempStr = CSVData(lNodeListIndex + lTransientArrayRows)
                                                sTempStr = sTempStr.Substring(InStrRev(sTempStr, ","))
                                                CSVData(lNodeListIndex + lTransientArrayRows) = CSVData(lNodeListIndex + lTransientArrayRows).Substring(0, CSVData(lNodeListIndex + lTransientArrayRows).Length - sTempStr.Length)
                                                CSVData(lNodeListIndex + lTransientArrayRows) &= (CSng(sTempStr) + CSng(sReturn(x).Substring(sReturn(x).IndexOf("=") + 1))).ToString
                                                lTransientArrayRows += 1
                                            End If
                                        End If
                                    Else
                                        CSVData(lNodeListIndex) &= "," & sReturn(x).Substring(sReturn(x).IndexOf("=") + 1).Trim
                                        lNodeListIndex += 1
                                    End If
                                End If
                            Next
                        ElseIf sLineFromFWH.Trim Like sParameterName & "(*,*)* = *" OrElse
                            sLineFromFWH.Trim Like sParameterName & "(*,*,*)* = *" Then
                            If ValidDataSet <> ValidData.TimestepsOnly AndAlso ValidDataSet <> ValidData.NodesOnly Then
                                If sParameterName = "Q[RAISE]" Then
                                    sParameterName = sLineFromFWH.Trim.Substring(0, 2)
                                    sReturn = ParseString(sLineFromFWH, sParameterName, lNodeDataLength, True)
                                    sParameterName = "Q[RAISE]"
                                ElseIf sParameterName = "G[LR]" Then
                                    sParameterName = sLineFromFWH.Trim.Substring(0, 2)
                                    sReturn = ParseString(sLineFromFWH, sParameterName, lNodeDataLength, True)
                                    sParameterName = "G[LR]"
                                Else
                                    sReturn = ParseString(sLineFromFWH, sParameterName, lNodeDataLength, True)
                                End If
                            Else
                                If ValidDataSet = ValidData.NodesOnly And NoTimesteps = 1 Then
                                    If sParameterName = "Q[RAISE]" Then
                                        sParameterName = sLineFromFWH.Trim.Substring(0, 2)
                                        sReturn = ParseString(sLineFromFWH, sParameterName, lNodeDataLength, True)
                                        sParameterName = "Q[RAISE]"
                                    ElseIf sParameterName = "G[LR]" Then
                                        sParameterName = sLineFromFWH.Trim.Substring(0, 2)
                                        sReturn = ParseString(sLineFromFWH, sParameterName, lNodeDataLength, True)
                                        sParameterName = "G[LR]"
                                    Else
                                        sReturn = ParseString(sLineFromFWH, sParameterName, lNodeDataLength, True)
                                    End If
                                ElseIf ValidDataSet = ValidData.NodesOnly And NoTimesteps > 1 Then
                                    ReDim Preserve NodeList(NoNodes - 1)
                                    Exit Do
                                Else
                                    lNodeDataLength = 0
                                End If
                            End If
                            If bFoundFTN Then
                                If sCurrentTimeStamp <> sLastTimeStamp Then
                                    sLastTimeStamp = sCurrentTimeStamp
                                    sLastIterationTimeStamp = sCurrentIterationTimeStamp
                                    sLastTransientTimeStamp = sCurrentTransientTimeStamp
                                    If sCurrentTimeStamp = "SS" Then
                                        TimeSteps(NoTimesteps) = sCurrentTimeStamp
                                    Else
                                        TimeSteps(NoTimesteps) = sCurrentTransientTimeStamp
                                    End If
                                    NoTimesteps += 1
                                    If NoTimesteps = 2 Then
                                        NoNodes = lNodeListIndex
                                    End If
                                    If ValidDataSet <> ValidData.NodesOnly Then
                                        lNodeListIndex = 0
                                    End If
                                    bFoundFTN = False
                                Else
                                    If sCurrentTimeStamp = "SS" Then
                                        If (sCurrentIterationTimeStamp <> sLastIterationTimeStamp) Then
                                            sLastIterationTimeStamp = sCurrentIterationTimeStamp
                                            TimeSteps(NoTimesteps) = sCurrentTimeStamp
                                            NoTimesteps += 1
                                            If NoTimesteps = 2 Then
                                                NoNodes = lNodeListIndex
                                            End If
                                            If ValidDataSet <> ValidData.NodesOnly Then
                                                lNodeListIndex = 0
                                            End If
                                        End If
                                        bFoundFTN = False
                                    ElseIf sCurrentTimeStamp = "TR" Then
                                        sLastTransientTimeStamp = sCurrentTransientTimeStamp
                                        TimeSteps(NoTimesteps) = sCurrentTransientTimeStamp
                                        NoTimesteps += 1
                                        If NoTimesteps = 2 Then
                                            NoNodes = lNodeListIndex
                                        End If
                                        If ValidDataSet <> ValidData.NodesOnly Then
                                            lNodeListIndex = 0
                                        End If
                                        bFoundFTN = False
                                    End If
                                End If
                            End If

                            ' A GL line gives linear conductors and any other matching line
                            ' radiative ones. The letter is stored in NodeTypeList for rows
                            ' created in the first timestep.
                            If sLineFromFWH.Trim Like "GL*" Then
                                sCoord = "L"
                            Else
                                sCoord = "R"
                            End If

                            For x = 1 To lNodeDataLength - 1
                                ' sNodeIDX is the conductor name, such as '(Z1:10,Z2:20)', and it
                                ' is split on commas into its node references.
                                Dim sNodeIDX As String = sReturn(x).Substring(0, sReturn(x).IndexOf("=") - 1).Trim
                                Dim sCoordArray() As String
                                Dim iElementCount As Integer

                                sCoordArray = ParseString(sNodeIDX, ",", iElementCount, True)

                                ' The first reference loses the opening parenthesis, and each
                                ' reference keeps only the text after its last colon. For example,
                                ' 'Z1:10' becomes '10', since InStrRev gives 3 and Substring(3)
                                ' gives '10'.
                                sCoordArray(0) = sCoordArray(0).Substring(1)
                                If Not (sCoordArray(0).IndexOf(":") = -1) Then
                                    sCoordArray(0) = sCoordArray(0).Substring(InStrRev(sCoordArray(0), ":"))
                                End If
                                If Not (sCoordArray(1).IndexOf(":") = -1) Then
                                    sCoordArray(1) = sCoordArray(1).Substring(InStrRev(sCoordArray(1), ":"))
                                End If
                                ' With two references the closing parenthesis sits on the second
                                ' one and is removed. With three it stays on the third, which is
                                ' not used.
                                If iElementCount = 2 Then
                                    sCoordArray(1) = sCoordArray(1).Substring(0, sCoordArray(1).Length - 1)
                                End If
                                If Not (IsNumeric(sCoordArray(0)) = True And IsNumeric(sCoordArray(1)) = True) Then
                                    Stop
                                End If

                                ' Only conductors whose first node number is smaller than the
                                ' second are recorded. For example, (…:20,…:10) is skipped, and
                                ' skipped entries do not advance the row cursor or the offset.
                                If CInt(sCoordArray(0)) < CInt(sCoordArray(1)) Then
                                    If NoTimesteps = 1 Then
                                        NodeList(lNodeListIndex + lTransientArrayRows) = sReturn(x).Substring(0, sReturn(x).IndexOf("=") - 1).Trim
                                        NodeTypeList(lNodeListIndex + lTransientArrayRows) = sCoord
                                        If sParameterName = "Q[RAISE]" Then
                                            If CSVData(lNodeListIndex + lTransientArrayRows) = "" Then
                                                CSVData(lNodeListIndex + lTransientArrayRows) = sReturn(x).Substring(sReturn(x).IndexOf("=") + 1).Trim
                                                lTransientArrayRows += 1
                                            Else
                                                If Not IsNumeric(sReturn(x).Substring(sReturn(x).IndexOf("=") + 1).Trim) Then
                                                    MsgBox("Non Numeric value detected in Output..." & sReturn(x).Substring(sReturn(x).IndexOf("=") + 1).Trim)
                                                Else
                                                    sTempStr = CSVData(lNodeListIndex + lTransientArrayRows)
                                                    CSVData(lNodeListIndex + lTransientArrayRows) = (CSng(sTempStr) + CSng(sReturn(x).Substring(sReturn(x).IndexOf("=") + 1))).ToString
                                                    lTransientArrayRows += 1
                                                End If
                                            End If
                                        Else
                                            CSVData(lNodeListIndex) = sReturn(x).Substring(sReturn(x).IndexOf("=") + 1).Trim
                                            lNodeListIndex += 1
                                        End If
                                    Else
                                        If sParameterName = "Q[RAISE]" Then
                                            If sLineFromFWH.Trim.Substring(0, 2) = sTransientParameter Then
                                                CSVData(lNodeListIndex + lTransientArrayRows) &= "," & sReturn(x).Substring(sReturn(x).IndexOf("=") + 1).Trim
                                                lTransientArrayRows += 1
                                            Else
                                                If Not IsNumeric(sReturn(x).Substring(sReturn(x).IndexOf("=") + 1).Trim) Then
                                                    MsgBox("Non Numeric value detected in Output..." & sReturn(x).Substring(sReturn(x).IndexOf("=") + 1).Trim)
                                                Else
                                                    sTempStr = CSVData(lNodeListIndex + lTransientArrayRows)
                                                    sTempStr = sTempStr.Substring(InStrRev(sTempStr, ","))
                                                    CSVData(lNodeListIndex + lTransientArrayRows) = CSVData(lNodeListIndex + lTransientArrayRows).Substring(0, CSVData(lNodeListIndex + lTransientArrayRows).Length - sTempStr.Length)
                                                    CSVData(lNodeListIndex + lTransientArrayRows) &= (CSng(sTempStr) + CSng(sReturn(x).Substring(sReturn(x).IndexOf("=") + 1))).ToString
                                                    lTransientArrayRows += 1
                                                End If
                                            End If
                                        Else
                                            CSVData(lNodeListIndex) &= "," & sReturn(x).Substring(sReturn(x).IndexOf("=") + 1).Trim
                                            lNodeListIndex += 1

                                        End If
                                    End If
                                End If

                            Next
                        ElseIf sLineFromFWH Like "Z# =*" Or sLineFromFWH Like "Z## =*" Or sLineFromFWH Like "Z### =*" Or sLineFromFWH Like "Z#### =*" Then
                            If NoTimesteps = 1 Then
                                SubModelIndex += 1
                                If SubModelIndex > SubModelKeys.GetUpperBound(0) Then
                                    ReDim Preserve SubModelKeys(SubModelIndex + 20)
                                End If
                                ' The key is the line without its last character, trimmed. For
                                ' example, 'Z12 =' gives 'Z12'.
                                SubModelKeys(SubModelIndex) = sLineFromFWH.Substring(0, sLineFromFWH.Trim.Length - 1).Trim
                            End If
                            'Consume the next line.  Should be a submodel name
                            sLineFromFWH = goStream.ReadLine
                            If IsNothing(sLineFromFWH) Then
                                Exit Do
                            Else
                                CurrentBytes += sLineFromFWH.Length + 2
                                sLineFromFWH = sLineFromFWH.Trim
                                If NoTimesteps = 1 Then
                                    SubModelIndex += 1
                                    If SubModelIndex > SubModelKeys.GetUpperBound(0) Then
                                        ReDim Preserve SubModelKeys(SubModelIndex + 20)
                                    End If
                                    ' The name skips the first two characters of its trimmed line
                                    ' and is stored in the slot right after its key.
                                    SubModelKeys(SubModelIndex) = sLineFromFWH.Substring(2).Trim
                                End If
                            End If
                        End If
                    ElseIf SourceFormat = "ESATBL" Then
                        If sLineFromFWH Like "*SOLVIT*" Then
                            sLastTimeStamp = sCurrentTimeStamp
                            sCurrentTimeStamp = "SS"
                            bFoundFTN = True
                        ElseIf sLineFromFWH Like "*SLFWBK*" Then
                            sLastTimeStamp = sCurrentTimeStamp
                            sCurrentTimeStamp = "TR"
                            bFoundFTN = True
                            If sLineFromFWH Like "TIMEN =*" Then
                                If sCurrentTimeStamp = "TR" Then
                                    sLastTransientTimeStamp = sCurrentTransientTimeStamp
                                    sCurrentTransientTimeStamp = sLineFromFWH.Substring(sLineFromFWH.IndexOf("=") + 1).Trim

                                    lNodeListIndex += lTransientArrayRows
                                    lTransientArrayRows = 0
                                End If
                            End If
                        ElseIf sLineFromFWH Like "TIMEN =*" Then
                            If sCurrentTimeStamp = "TR" Then
                                sLastTransientTimeStamp = sCurrentTransientTimeStamp
                                sCurrentTransientTimeStamp = sLineFromFWH.Substring(sLineFromFWH.IndexOf("=") + 1).Trim
                                lNodeListIndex += lTransientArrayRows
                                lTransientArrayRows = 0
                            End If
                            bFoundFTN = True
                            If sCurrentTimeStamp = "" Then
                                sCurrentTimeStamp = "TR"
                                sLastTimeStamp = ""
                            End If
                        ElseIf sLineFromFWH.ToUpper Like "+[A-Z]*" Then
                            sSubModelName = sLineFromFWH.Substring(1)
                            lNodeListIndex += lTransientArrayRows
                            sTransientParameter = ""
                        ElseIf sLineFromFWH Like "TABLE OUTPUT WITH ZENTS*" Then
                            sSubModelKeyLine = sLineFromFWH.Substring(sLineFromFWH.IndexOf("'"))
                            sSubModelKeyLine = sSubModelKeyLine.Substring(1, sSubModelKeyLine.Length - 2)
                            sKeyColumns = ParseString(sSubModelKeyLine, ",", lSubModelData, True)

                            ' A key list met before any solution marker opens an 'Initial'
                            ' timestep, so that tables printed before the solution still get a
                            ' label.
                            If sCurrentTimeStamp = "" Then
                                sLastTimeStamp = sCurrentTimeStamp
                                sCurrentTimeStamp = "Initial"
                                bFoundFTN = True
                            End If
                        ElseIf sLineFromFWH.Substring(0, 1) = "1" And sLineFromFWH.Trim = "1" Then
                            'The first page is just an explanation of the zone numbers...
                            For x = 1 To 2
                                sLineFromFWH = goStream.ReadLine
                                If IsNothing(sLineFromFWH) Then
                                    Exit Do
                                End If
                                CurrentBytes += sLineFromFWH.Length + 2
                            Next x
                            'Now we are at the beginning of the returned data
                        ElseIf sDataLine Like "       NODE*" Then
                            sLastNodeList = sNodeList
                            sNodeList = ""
                            For x = 0 To sLineFromFWH.Length - 1
                                If sLineFromFWH.Substring(x, 1) = " " Then
                                    If sNodeList.Substring(sNodeList.Length - 1) <> "," Then
                                        sNodeList &= ","
                                    End If
                                Else
                                    sNodeList &= sLineFromFWH.Substring(x, 1)
                                End If
                            Next
                            sNodeColumns = ParseString(sNodeList, ",", lNodeColumnCount, True)
                            ' A header different from the previous one starts a new set of columns
                            ' for the same nodes. The offset returns to 0 so those columns land on
                            ' the rows already begun.
                            If sNodeList <> sLastNodeList Then
                                lTransientArrayRows = 0
                            End If

                            ' The line after the header is consumed here. When it is blank,
                            ' bFirstNode stays True and rows count until the next blank line,
                            ' which clears it in the main loop. When it is not blank, the block is
                            ' not read.
                            bFirstNode = True

                            sLineFromFWH = goStream.ReadLine
                            If IsNothing(sLineFromFWH) Then
                                Exit Do
                            Else
                                CurrentBytes += sLineFromFWH.Length + 2
                                sLineFromFWH = sLineFromFWH.Trim
                                If sLineFromFWH.ToString <> "" Then
                                    bFirstNode = False
                                End If
                            End If
                        ElseIf sLineFromFWH Like "VALUES FOR ENTITY Q*" Then
                            If sParameterName = "Q[RAISE]" Then
                                lTransientArrayRows = 0
                            End If
                            If sTransientParameter = "" Then
                                sTransientParameter = sLineFromFWH.Trim.Substring(sLineFromFWH.Trim.IndexOf("Q"), 2)
                            End If
                        ElseIf sLineFromFWH = "" Then
                            'skip any further processing and go to the next line from the input file
                        Else

                            ' A value row needs a key list, a space, a numeric first token (the
                            ' node) and an open block.
                            If sSubModelKeyLine <> "" AndAlso sLineFromFWH.IndexOf(" ") <> -1 AndAlso
                                IsNumeric(sLineFromFWH.Substring(0, sLineFromFWH.IndexOf(" "))) AndAlso bFirstNode Then

                                If ValidDataSet = ValidData.TimestepsOnly OrElse ValidDataSet = ValidData.NodesOnly Then
                                    If ValidDataSet = ValidData.NodesOnly And NoTimesteps > 1 Then
                                        ReDim Preserve NodeList(NoNodes - 1)
                                        Exit Do
                                    ElseIf Not (ValidDataSet = ValidData.NodesOnly And NoTimesteps = 1) Then
                                        lNodeDataLength = 0
                                    End If
                                End If

                                'We are at the beginning of a row.  Need to determine which column of data it starts in.
                                'Remember that NODE was the starting keyword.  Now the first column should be MODEL_XX

                                For j = 0 To sLineFromFWH.Length - 1
                                    If sLineFromFWH.Substring(j, 1) = " " Then
                                        sSearchResult = sLineFromFWH.Substring(0, j)
                                        Exit For
                                    End If
                                Next
                                If sSearchResult <> "" Then
                                    sLineFromFWH = sLineFromFWH.Substring(sSearchResult.Length).Trim
                                Else
                                    Stop
                                End If

                                'Now go through the remaining string and record every value as a column.

                                If sSubModelKeyLine Like "*L*" And sNodeList Like "*LABEL*" Then
                                    sTmpCSVStr = ""
                                    sTmpStr2 = ""
                                    sTmpStr3 = ""

                                    ' With the label first, the row is scanned from the right.
                                    ' Each run of spaces closes one value with '|', until the
                                    ' column index reaches LABEL; everything left of that point is
                                    ' kept as the label.
                                    If sSubModelKeyLine Like "L*" Then
                                        'This is the first type of encoded table.
                                        'We need to recreate the string in reverse so that we have accurately positioned spaces for all
                                        'columns of data after the label column.

                                        sTmpStr2 = ""
                                        x = lNodeColumnCount - 1
                                        For j = sLineFromFWH.Length - 1 To 0 Step -1
                                            If sLineFromFWH.Substring(j, 1) = " " Then
                                                If sTmpStr2.Substring(0, 1) <> "|" Then
                                                    sTmpStr2 = "|" & sTmpStr2
                                                    x -= 1
                                                End If
                                                If sNodeColumns(x) = "LABEL" Then
                                                    lStartPos = 0
                                                    lEndPos = j
                                                    Exit For
                                                End If
                                            Else
                                                sTmpStr2 = sLineFromFWH.Substring(j, 1) & sTmpStr2
                                            End If
                                        Next
                                        sTmpCSVStr = sLineFromFWH.Substring(0, lEndPos).Trim & sTmpStr2
                                    ElseIf sSubModelKeyLine Like "*L" Then
                                        'Scan up to the beginning of the LABEL column
                                        sTmpStr2 = ""
                                        x = 0
                                        For j = 0 To sLineFromFWH.Length - 1
                                            If sLineFromFWH.Substring(j, 1) = " " Then
                                                If Not sTmpStr2.EndsWith("|") Then
                                                    sTmpStr2 &= "|"
                                                    x += 1
                                                End If
                                                If sNodeColumns(x) = "LABEL" Then
                                                    lStartPos = j
                                                    lEndPos = sLineFromFWH.Length - 1
                                                    Exit For
                                                End If
                                            Else
                                                sTmpStr2 &= sLineFromFWH.Substring(j, 1)
                                            End If
                                        Next

                                        sTmpCSVStr = sTmpStr2 & sLineFromFWH.Substring(lStartPos).Trim
                                    Else
                                        'This is the third type of encoded table.

                                        sTmpStr2 = ""
                                        x = 0
                                        For j = 0 To sLineFromFWH.Length - 1
                                            If sLineFromFWH.Substring(j, 1) = " " Then
                                                If Not sTmpStr2.EndsWith("|") Then
                                                    sTmpStr2 &= "|"
                                                    x += 1
                                                End If
                                                If sNodeColumns(x) = "LABEL" Then
                                                    lStartPos = j
                                                    lEndPos = sLineFromFWH.Length - 1
                                                    Exit For
                                                End If
                                            Else
                                                sTmpStr2 &= sLineFromFWH.Substring(j, 1)
                                            End If
                                        Next

                                        sTmpStr3 = ""
                                        x = lNodeColumnCount - 1
                                        For j = sLineFromFWH.Length - 1 To 0 Step -1
                                            If sLineFromFWH.Substring(j, 1) = " " Then
                                                If sTmpStr3.Substring(0, 1) <> "|" Then
                                                    sTmpStr3 = "|" & sTmpStr3
                                                    x -= 1
                                                End If
                                                If sNodeColumns(x) = "LABEL" Then
                                                    lStartPos = 0
                                                    lEndPos = j
                                                    Exit For
                                                End If
                                            Else
                                                sTmpStr3 = sLineFromFWH.Substring(j, 1) & sTmpStr3
                                            End If
                                        Next

                                        sTmpCSVStr = sTmpStr2 & sLineFromFWH.Substring(lStartPos, lEndPos - lStartPos).Trim & sTmpStr3
                                    End If

                                Else
                                    'This is the second type of encoded table.  The first column will be just like all of the other columns of data.
                                    sTmpCSVStr = ""
                                    For j = 0 To sLineFromFWH.Length - 1
                                        If sLineFromFWH.Substring(j, 1) = " " Then
                                            If Not sTmpCSVStr.EndsWith("|") Then
                                                sTmpCSVStr = sTmpCSVStr & "|"
                                                x -= 1
                                            End If
                                        Else
                                            sTmpCSVStr = sTmpCSVStr & sLineFromFWH.Substring(j, 1)
                                        End If
                                    Next
                                End If
                                ' The page's values are appended to the row after '|'. A row
                                ' spread over several pages collects its pieces until the page
                                ' whose last header column matches the last key column.
                                If lNodeColumnCount > 0 And lSubModelData > 0 Then
                                    CSVData(lNodeListIndex + lTransientArrayRows) = CSVData(lNodeListIndex + lTransientArrayRows) & "|" & sTmpCSVStr
                                    ' On the final page the row is split. The text before the
                                    ' first '|' is what earlier timesteps left, and the rest lines
                                    ' up with the key columns. For example, '10.0|20.5|3.1' with
                                    ' keys T,QS and parameter T gives '10.0,20.5'.
                                    If sNodeColumns(lNodeColumnCount - 1) = sKeyColumns(lSubModelData - 1) OrElse (sNodeColumns(lNodeColumnCount - 1) = "LABEL" And sKeyColumns(lSubModelData - 1) = "L") Then
                                        sTmpCSVStr = CSVData(lNodeListIndex + lTransientArrayRows)
                                        CSVData(lNodeListIndex + lTransientArrayRows) = sTmpCSVStr.Substring(0, sTmpCSVStr.IndexOf("|"))
                                        NodeList(lNodeListIndex + lTransientArrayRows) = sSearchResult
                                        sTmpCSVStr = sTmpCSVStr.Substring(sTmpCSVStr.IndexOf("|") + 1)
                                        sReturn = ParseString(sTmpCSVStr, "|", lNodeDataLength, True)
                                        sTmpCSVStr = "0.00"
                                        ' Under Q[RAISE], every key column matching the pattern is
                                        ' added, starting from 0.00. For example, QS 2.0 and QA
                                        ' 0.5 give '2.5'. Non-numeric entries are reported and
                                        ' left out of the sum.
                                        If sParameterName = "Q[RAISE]" Then
                                            For x = 0 To lSubModelData - 1
                                                If sKeyColumns(x) Like sParameterName Then
                                                    If IsNumeric(sReturn(x)) Then
                                                        sTmpCSVStr = (CSng(sTmpCSVStr) + CSng(sReturn(x))).ToString.Trim
                                                    Else
                                                        MsgBox("Non numeric data detected in output.  InputStr = " & vbCrLf & sLineFromFWH)
                                                    End If
                                                End If
                                            Next
                                            ' The first timestep writes the value without a
                                            ' leading comma, because the row started empty.
                                            CSVData(lNodeListIndex + lTransientArrayRows) = CSVData(lNodeListIndex + lTransientArrayRows) & IIf(NoTimesteps = 1, "", ",") & sTmpCSVStr
                                        Else
                                            For x = 0 To lSubModelData - 1
                                                If sKeyColumns(x) = sParameterName Then
                                                    CSVData(lNodeListIndex + lTransientArrayRows) = CSVData(lNodeListIndex + lTransientArrayRows) & IIf(NoTimesteps = 1, "", ",") & sReturn(x)
                                                    Exit For
                                                End If
                                            Next
                                        End If
                                    End If
                                    ' The offset advances after every qualifying row, complete or
                                    ' not, so the next row lands one place further down. A new
                                    ' header resets it for the next page of columns.
                                    lTransientArrayRows += 1
                                End If

                                ' Here the timestep check follows the write. The first row of a
                                ' new block is therefore written before the cursor is reset by the
                                ' new label.
                                If bFoundFTN Then
                                    If sCurrentTimeStamp <> sLastTimeStamp Then
                                        sLastTimeStamp = sCurrentTimeStamp
                                        sLastIterationTimeStamp = sCurrentIterationTimeStamp
                                        sLastTransientTimeStamp = sCurrentTransientTimeStamp
                                        ' In this branch 'Initial' is also stored as its own label
                                        ' rather than a transient time.
                                        If sCurrentTimeStamp = "SS" Or sCurrentTimeStamp = "Initial" Then
                                            TimeSteps(NoTimesteps) = sCurrentTimeStamp
                                        Else
                                            TimeSteps(NoTimesteps) = sCurrentTransientTimeStamp
                                        End If
                                        NoTimesteps += 1
                                        If NoTimesteps = 2 Then
                                            NoNodes = lNodeListIndex
                                        End If
                                        If ValidDataSet <> ValidData.NodesOnly Then
                                            lNodeListIndex = 0
                                        End If
                                        bFoundFTN = False
                                    Else
                                        If sCurrentTimeStamp = "SS" Then
                                            If (sCurrentIterationTimeStamp <> sLastIterationTimeStamp) Then
                                                sLastIterationTimeStamp = sCurrentIterationTimeStamp
                                                TimeSteps(NoTimesteps) = sCurrentTimeStamp
                                                NoTimesteps += 1
                                                If NoTimesteps = 2 Then
                                                    NoNodes = lNodeListIndex
                                                End If
                                                If ValidDataSet <> ValidData.NodesOnly Then
                                                    lNodeListIndex = 0
                                                End If
                                            End If
                                            bFoundFTN = False
                                        ElseIf sCurrentTimeStamp = "TR" Then
                                            sLastTransientTimeStamp = sCurrentTransientTimeStamp
                                            TimeSteps(NoTimesteps) = sCurrentTransientTimeStamp
                                            NoTimesteps += 1
                                            If NoTimesteps = 2 Then
                                                NoNodes = lNodeListIndex
                                            End If
                                            If ValidDataSet <> ValidData.NodesOnly Then
                                                lNodeListIndex = 0
                                            End If
                                            bFoundFTN = False
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    ElseIf SourceFormat = "TMG" Then
                        ' A "-99999" line starts a new timestep and restarts the row index.
                        ' The time after the first six characters becomes its label.
                        If sLineFromFWH Like "-99999*" Then
                            sCurrentTransientTimeStamp = sLineFromFWH.Substring(6).Trim
                            TimeSteps(NoTimesteps) = sCurrentTransientTimeStamp
                            NoTimesteps += 1
                            If NoTimesteps = 2 Then NoNodes = lNodeListIndex
                            lNodeListIndex = 0
                        Else
                            ' Each non-marker line is split on the parameter name and then divided
                            ' at its first space into a name and a value.
                            If ValidDataSet <> ValidData.TimestepsOnly AndAlso ValidDataSet <> ValidData.NodesOnly Then
                                sReturn = ParseString(sLineFromFWH, sParameterName, lNodeDataLength, True)
                            Else
                                If ValidDataSet = ValidData.NodesOnly And NoTimesteps = 1 Then
                                    sReturn = ParseString(sLineFromFWH, sParameterName, lNodeDataLength, True)
                                ElseIf ValidDataSet = ValidData.NodesOnly And NoTimesteps > 1 Then
                                    ReDim Preserve NodeList(NoNodes - 1)
                                    Exit Do
                                Else
                                    lNodeDataLength = 0
                                End If
                            End If
                            ' Names and first values are written while NoTimesteps is 1, i.e.
                            ' in the block after the first marker, and later blocks append by
                            ' position.
                            If NoTimesteps = 1 Then
                                NodeList(lNodeListIndex) = sReturn(x).Substring(0, sReturn(x).IndexOf(" ")).Trim
                                CSVData(lNodeListIndex) = sReturn(x).Substring(sReturn(x).IndexOf(" ") + 1).Trim
                                lNodeListIndex += 1
                            Else
                                CSVData(lNodeListIndex) &= "," & sReturn(x).Substring(sReturn(x).IndexOf(" ") + 1).Trim
                                lNodeListIndex += 1
                            End If
                        End If
                    ElseIf SourceFormat = "TAK" Then
                        If sLineFromFWH Like "Begin Solution: Routine SSITER*" Then
                            sLocation = "Found Steady Solution"
                            If DebugDataset Then MsgBox(sLocation)
                            sLastTimeStamp = sCurrentTimeStamp
                            sCurrentTimeStamp = "SS"
                            ' Each steady marker stores its own small number as the iteration
                            ' stamp: 0 at the start, 1 when converged, 2 when not converged.
                            sCurrentIterationTimeStamp = 0
                            bFoundFTN = True
                        ElseIf sLineFromFWH Like "Begin Solution: Routine FWDBCK*" Or
                            sLineFromFWH Like "Begin Solution: Routine FWDWRD*" Or
                            sLineFromFWH Like "Begin Solution: Routine BCKWRD*" Then
                            sLocation = "Found Transient Solution"
                            If DebugDataset Then MsgBox(sLocation)
                            sLastTimeStamp = sCurrentTimeStamp
                            sCurrentTimeStamp = "TR"
                            bFoundFTN = True
                        ElseIf sLineFromFWH.Trim Like "Solution has converged after*" Then
                            sLocation = "Found Steady Solution"
                            If DebugDataset Then MsgBox(sLocation)
                            sLastTimeStamp = sCurrentTimeStamp
                            sCurrentTimeStamp = "SS"
                            sCurrentIterationTimeStamp = 1
                            bFoundFTN = True
                        ElseIf sLineFromFWH.Trim Like "Solution has NOT converged after*" Then
                            sLocation = "Found Steady Solution"
                            If DebugDataset Then MsgBox(sLocation)
                            sLastTimeStamp = sCurrentTimeStamp
                            sCurrentTimeStamp = "SS"
                            sCurrentIterationTimeStamp = 2
                            bFoundFTN = True
                        ElseIf sLineFromFWH Like "Time =*" Then
                            sLocation = "Found Problem Time"
                            If DebugDataset Then MsgBox(sLocation)
                            If sCurrentTimeStamp = "TR" Then
                                sLastTransientTimeStamp = sCurrentTransientTimeStamp
                                sCurrentTransientTimeStamp = sLineFromFWH.Substring(sLineFromFWH.IndexOf("=") + 1)
                                sCurrentTransientTimeStamp = sCurrentTransientTimeStamp.Substring(1, sCurrentTransientTimeStamp.IndexOf(":") - 1).Trim
                            End If
                            bFoundFTN = True
                        ElseIf sLineFromFWH Like sParameterName & "######=*" OrElse
                            sLineFromFWH Like sParameterName & " #####=*" OrElse
                            sLineFromFWH Like sParameterName & "  ####=*" OrElse
                            sLineFromFWH Like sParameterName & "   ###=*" OrElse
                            sLineFromFWH Like sParameterName & "    ##=*" OrElse
                            sLineFromFWH Like sParameterName & "     #=*" Then
                            If DebugDataset And (sLocation <> "Found Data Line") Then MsgBox("Found Data Line")
                            sLocation = "Found Data Line"
                            ' Every armed data line registers a new label, steady or transient,
                            ' without comparing stamps. The marker lines alone decide how many
                            ' timesteps there are.
                            If bFoundFTN Then
                                If sCurrentTimeStamp = "SS" Then
                                    TimeSteps(NoTimesteps) = sCurrentTimeStamp
                                Else
                                    TimeSteps(NoTimesteps) = sCurrentTransientTimeStamp
                                End If
                                NoTimesteps += 1
                                If NoTimesteps = 2 Then
                                    NoNodes = lNodeListIndex
                                End If
                                If ValidDataSet <> ValidData.NodesOnly Then
                                    lNodeListIndex = 0
                                End If
                                bFoundFTN = False
                            End If
                            If ValidDataSet <> ValidData.TimestepsOnly AndAlso ValidDataSet <> ValidData.NodesOnly Then
                                sReturn = ParseString(sLineFromFWH, sParameterName, lNodeDataLength, True)
                            Else
                                If ValidDataSet = ValidData.NodesOnly And NoTimesteps = 1 Then
                                    sReturn = ParseString(sLineFromFWH, sParameterName, lNodeDataLength, True)
                                ElseIf ValidDataSet = ValidData.NodesOnly And NoTimesteps > 1 Then
                                    ReDim Preserve NodeList(NoNodes - 1)
                                    Exit Do
                                Else
                                    lNodeDataLength = 0
                                End If
                            End If
                            For x = 1 To lNodeDataLength - 1
                                ' For conductors, each block starts by marking rows as linear.
                                ' This assignment only happens at the first row, so the type
                                ' carries forward from row to row.
                                If lNodeListIndex = 0 And SourceParameter = "G" Then
                                    'This is the first entry in the array and it is a Conductor.
                                    sCoord = "L"
                                End If
                                If NoTimesteps = 1 Then
                                    NodeList(lNodeListIndex) = sReturn(x).Substring(0, sReturn(x).IndexOf("=")).Trim
                                    CSVData(lNodeListIndex) = sReturn(x).Substring(sReturn(x).IndexOf("=") + 1).Trim
                                    ' A first-timestep value below 1e-8 switches the type to
                                    ' radiative for this row and every later row of the block. For
                                    ' example, values 0.5, 2e-9 and 3.0 give L, R, R.
                                    If CSng(CSVData(lNodeListIndex)) < 0.00000001 Then
                                        sCoord = "R"
                                    End If

                                    NodeTypeList(lNodeListIndex) = sCoord
                                    lNodeListIndex += 1
                                Else
                                    CSVData(lNodeListIndex) &= "," & sReturn(x).Substring(sReturn(x).IndexOf("=") + 1).Trim
                                    lNodeListIndex += 1
                                End If
                            Next
                        End If
                    ElseIf SourceFormat = "TSS" Then
                        If sLineFromFWH.Substring(0, 1) = "C" Then
                            'This is a comment.  Ignore it and go to the next line.
                        Else
                            'This is a device function.
                            sLineFromFWH = sLineFromFWH.Replace(" ", "")
                            If sLineFromFWH Like "HEADERARRAY*" Then
                                bHeaderArrayFlag = True
                            ElseIf sLineFromFWH Like "HEADER*" Then
                                bHeaderArrayFlag = False
                            ElseIf sLineFromFWH Like "MQ*" Or sLineFromFWH Like "Q*" Then
                                If bControlled = False Then
                                    bTSS = True
                                End If
                                'The line is in the format Q=2.7988E+05 or MQ=3.90349E+00*.001
                                sAreaMult = "1."
                                ' Under parameter Q, the value after '*' multiplies the steady
                                ' value and every value already stored in the row. A non-numeric
                                ' multiplier falls back to 1.
                                If sLineFromFWH.IndexOf("*") <> -1 And sParameterName = "Q" Then
                                    'The multiplier is the value found right after the *
                                    sAreaMult = sLineFromFWH.Substring(sLineFromFWH.IndexOf("*") + 1)
                                    If Not IsNumeric(sAreaMult) Then
                                        MsgBox("Area Multiplier " & sAreaMult & " is not a numeric.  Setting to 1.0")
                                        sAreaMult = "1."
                                    End If
                                    ' Substring(1, …) drops the first character and stops before
                                    ' '*'. For example, 'Q=2.0*0.5' gives '=2.0', and the value
                                    ' after '=' is '2.0'.
                                    sLineFromFWH = sLineFromFWH.Substring(1, sLineFromFWH.IndexOf("*") - 1)
                                ElseIf sLineFromFWH.IndexOf("*") <> -1 Then
                                    sLineFromFWH = sLineFromFWH.Substring(1, sLineFromFWH.IndexOf("*") - 1)
                                End If
                                ' The steady value is placed in front of what the row already
                                ' holds, separate from the $HEAT rows counted by NoNodes. The
                                ' post-loop TSS step labels this first column 'SS'.
                                CSVData(lNodeListIndex) = sLineFromFWH.Substring(sLineFromFWH.IndexOf("=") + 1) & CSVData(lNodeListIndex)
                                ' Multiplication turns the row into a number list again. For
                                ' example, '2.0,4.0,6.0' with multiplier 0.5 becomes '1,2,3'.
                                If sAreaMult <> "1." Then
                                    Dim sLineItems() As String
                                    Dim iItemCount As Integer
                                    sLineItems = ParseString(CSVData(lNodeListIndex), ",", iItemCount, True)
                                    CSVData(lNodeListIndex) = (CSng(sLineItems(0)) * CSng(sAreaMult)).ToString
                                    For lIndex = 1 To iItemCount - 1
                                        CSVData(lNodeListIndex) = CSVData(lNodeListIndex) & "," & (CSng(sLineItems(lIndex)) * CSng(sAreaMult)).ToString
                                    Next
                                End If
                                lNodeListIndex += 1

                            ElseIf sLineFromFWH Like "MCALLDA11MC*" Or sLineFromFWH Like "CALLDA11MC*" Then
                                bControlled = True

                            ElseIf sLineFromFWH Like "MIF(*" Or sLineFromFWH Like "IF(*" Then
                                'Do nothing
                            ElseIf sLineFromFWH Like "MELSE" Or sLineFromFWH Like "ELSE" Then
                                'Do nothing
                            ElseIf sLineFromFWH Like "MENDIF" Or sLineFromFWH Like "ENDIF" Then
                                'Do nothing
                            ElseIf sLineFromFWH = "END" Then
                                'Do nothing
                            ElseIf sLineFromFWH Like "*#$TIMEARRAY" Or sLineFromFWH Like "*#=$TIMEARRAY" Then
                                ' The time list restarts as a single empty entry. Each following
                                ' value line adds ',value' to it, so it begins with a comma until
                                ' 'SS' is put in front after the loop.
                                bTimeArrayFlag = True
                                ReDim TimeSteps(0)
                            ElseIf sLineFromFWH Like "*#$HEAT*" Or sLineFromFWH Like "*#=$HEAT*" Then
                                ' A $HEAT line adds one node named by the text after its colon.
                                ' The value lines that follow are appended to that node's row.
                                bTimeArrayFlag = False
                                NoNodes += 1
                                NodeList(NoNodes - 1) = sLineFromFWH.Substring(sLineFromFWH.IndexOf(":") + 1)
                            Else
                                If bTimeArrayFlag = False Then
                                    CSVData(NoNodes - 1) &= "," & sLineFromFWH
                                Else
                                    TimeSteps(0) &= "," & sLineFromFWH
                                End If
                            End If
                        End If
                    ElseIf SourceFormat = "Desktop" Then
                        'if this is a "C" line then check the line for a data name.  if there is no data name
                        'then skip this line and continue with the next line.
                        If sLineFromFWH.Length >= 23 AndAlso sLineFromFWH.Substring(0, 23).ToUpper = "C RELATIVE NODE STORAGE" Then
                            bIsMatrix = False
                            bIsAdiabatic = True
                            bIsBoundary = False
                            bHeatFluxHeader = False
                            bIsAdiabatic = False
                        ElseIf sLineFromFWH.Length >= 13 AndAlso sLineFromFWH.Substring(0, 13).ToUpper = "C DUMMY ARRAY" Then
                            'we probably don't care about any array names being written.
                        ElseIf sLineFromFWH.Length >= 23 AndAlso sLineFromFWH.Substring(0, 23).ToUpper = "C SCALE FACTORS USED BY" Then
                            bHeatFluxHeader = True
                            bIsBoundary = False
                            bIsMatrix = False
                            bIsAdiabatic = True
                        ElseIf sLineFromFWH.IndexOf("for node") <> -1 Or sLineFromFWH.IndexOf("Area =") <> -1 Then
                            If iNodeCount = 1 And iHeatFluxState < 5 And iHeatFluxState > 0 And bFoundAreaUnits = False Then
                                bFoundAreaUnits = True
                            End If
                            ' The tests go from the longest combination to single components,
                            ' because 'solar' also appears inside the combined phrases.
                            If sLineFromFWH.IndexOf("solar albedo planetshine") <> -1 Then
                                iHeatFluxState = 1
                            ElseIf sLineFromFWH.IndexOf("solar albedo") <> -1 Then
                                iHeatFluxState = 2
                            ElseIf sLineFromFWH.IndexOf("solar planetshine") <> -1 Then
                                iHeatFluxState = 3
                            ElseIf sLineFromFWH.IndexOf("albedo planetshine") <> -1 Then
                                iHeatFluxState = 4
                            ElseIf sLineFromFWH.IndexOf("solar") <> -1 Then
                                iHeatFluxState = 5
                            ElseIf sLineFromFWH.IndexOf("albedo") <> -1 Then
                                iHeatFluxState = 6
                            ElseIf sLineFromFWH.IndexOf("planetshine") <> -1 Then
                                iHeatFluxState = 7
                            End If
                            iNodeCount = 0
                        ElseIf sLineFromFWH.Length >= 16 AndAlso sLineFromFWH.Substring(0, 16).ToUpper = "C     AREA UNITS" Then
                            sAreaUnits = sLineFromFWH.Substring(18).Trim
                        ElseIf sLineFromFWH.Length >= 22 AndAlso sLineFromFWH.Substring(0, 22).ToUpper = "C     DATA ARRAY UNITS" Then
                            'For Heat Flux we need to ensure that the data units are per unit area.
                            If SourceParameter Like "*""" Then
                                ' Flux requires data units ending in '/' and the area units.
                                ' Otherwise the trailing quote is removed and the run continues as
                                ' heat rate.
                                If Not (sLineFromFWH.Substring(24).Trim Like "*/" & sAreaUnits) Then
                                    MsgBox("Heat Flux requested, but only Heat Rate data found in " & SourceFile & vbCrLf & "Changing Parameter to Heat Rate.")
                                    SourceParameter = SourceParameter.Substring(0, SourceParameter.Length - 1)
                                End If
                            End If
                        ElseIf sLineFromFWH.Length >= 12 AndAlso sLineFromFWH.Substring(0, 12).ToUpper = "C TIME ARRAY" Then
                            iHeatFluxState = 0
                            bIsBoundary = False
                            bIsAdiabatic = True
                            bHeatFluxHeader = False
                        ElseIf sLineFromFWH.Length >= 17 AndAlso sLineFromFWH.Substring(0, 17).ToUpper = "C AVERAGE HEATING" Then
                            bIsBoundary = True
                            bHeatFluxHeader = False
                        ElseIf sLineFromFWH.Length >= 1 AndAlso sLineFromFWH.Substring(0, 1).ToUpper = "C" Then
                            'do nothing
                        ElseIf sLineFromFWH.Length >= 6 AndAlso (sLineFromFWH.Substring(0, 5).ToUpper = "PSTOP" Or sLineFromFWH.Substring(0, 6).ToUpper = "PSTART") Then
                            'do nothing
                        ElseIf sLineFromFWH.Length >= 17 AndAlso sLineFromFWH.Substring(0, 17).ToUpper = "HEADER ARRAY DATA" Then
                            bIsAdiabatic = True
                            bIsMatrix = False
                            bIsBoundary = False
                            bHeatFluxHeader = False
                            bIsAdiabatic = False
                        ElseIf sLineFromFWH.Length >= 18 AndAlso sLineFromFWH.Substring(0, 18).ToUpper = "HEADER CARRAY DATA" Then
                            bIsMatrix = True
                            bIsAdiabatic = False
                            bIsBoundary = False
                            bHeatFluxHeader = False
                        Else
                            ' The flags are tested in a fixed priority: scale factors, average
                            ' heating, relative storage, time array, then node arrays. An '=' line
                            ' starts a new list, and a line without one continues the current
                            ' list.
                            If sLineFromFWH.IndexOf("=") <> -1 And bHeatFluxHeader Then
                                'This supports names that exceed the variable length and span multiple lines.
                                sScaleFactor = sLineFromFWH.Substring(sLineFromFWH.IndexOf("=") + 1).Trim
                            ElseIf bHeatFluxHeader Then
                                sScaleFactor = sScaleFactor & "," & sLineFromFWH.Trim
                            ElseIf sLineFromFWH.IndexOf("=") <> -1 And bIsBoundary Then
                                sAverageHeating = sLineFromFWH.Substring(sLineFromFWH.IndexOf("=") + 1).Trim
                            ElseIf bIsBoundary Then
                                sAverageHeating = sAverageHeating & "," & sLineFromFWH.Trim
                            ElseIf sLineFromFWH.IndexOf("=") <> -1 And bIsMatrix Then
                                ' The storage list keeps appending across lines. Names and numbers
                                ' are mixed in it, and after the loop they are split into subtotal
                                ' names and node numbers.
                                sRelativeNodeStorage = sRelativeNodeStorage & IIf(sRelativeNodeStorage = "", "", ",") & sLineFromFWH.Substring(sLineFromFWH.IndexOf("=") + 1).Trim
                            ElseIf sLineFromFWH.IndexOf("=") <> -1 And iHeatFluxState = 0 And bIsAdiabatic Then
                                sTimeArray = sLineFromFWH.Substring(sLineFromFWH.IndexOf("=") + 1).Trim
                                iNodeCount += 1
                            ElseIf iHeatFluxState = 0 And bIsAdiabatic Then
                                'This means that there are no equals signs, and all we have is data values.  Append the data to the existing string and then continue.
                                sTimeArray = sTimeArray & "," & sLineFromFWH.Substring(sLineFromFWH.IndexOf("=") + 1).Trim
                            ElseIf sLineFromFWH.IndexOf("=") <> -1 And iHeatFluxState <> 0 And bIsAdiabatic Then
                                ' Each '=' line in a component section creates a row named by the
                                ' text before '=' and holding the values after it. iNodeCount
                                ' counts the rows within the current component group.
                                iNodeCount += 1
                                lNodeListIndex += 1
                                NodeList(lNodeListIndex - 1) = sLineFromFWH.Substring(0, sLineFromFWH.IndexOf("=")).Trim
                                CSVData(lNodeListIndex - 1) = sLineFromFWH.Substring(sLineFromFWH.IndexOf("=") + 1).Trim
                                ' The prefix comes from the component state and the position in
                                ' the group. For example, under 'solar planetshine' (state 3) the
                                ' first array is SOLAR. and the second EARTH.
                                If iHeatFluxState <= 3 And iNodeCount = 1 Then
                                    sLineFromFWH = "SOLAR."
                                ElseIf iHeatFluxState <= 2 And iNodeCount = 2 Then
                                    sLineFromFWH = "ALBEDO."
                                ElseIf iHeatFluxState = 1 And iNodeCount = 3 Then
                                    sLineFromFWH = "EARTH."
                                ElseIf iHeatFluxState = 3 And iNodeCount = 2 Then
                                    'solar and planetshine only
                                    sLineFromFWH = "EARTH."
                                ElseIf iHeatFluxState = 4 And iNodeCount = 1 Then
                                    'albedo and planetshine only
                                    sLineFromFWH = "ALBEDO."
                                ElseIf iHeatFluxState = 4 And iNodeCount = 2 Then
                                    sLineFromFWH = "EARTH."
                                ElseIf iHeatFluxState = 5 And iNodeCount = 1 Then
                                    sLineFromFWH = "SOLAR."
                                ElseIf iHeatFluxState = 6 And iNodeCount = 1 Then
                                    sLineFromFWH = "ALBEDO."
                                ElseIf iHeatFluxState = 7 And iNodeCount = 1 Then
                                    sLineFromFWH = "EARTH."
                                End If
                                NodeList(lNodeListIndex - 1) = sLineFromFWH & NodeList(lNodeListIndex - 1)
                            ElseIf bIsAdiabatic Then
                                CSVData(lNodeListIndex - 1) = CSVData(lNodeListIndex - 1) & "," & sLineFromFWH.Trim
                            End If
                        End If

                    ElseIf SourceFormat = "GFF" Then
                        If sLineFromFWH Like "Description*" Then
                            'We will ignore this line
                        ElseIf sLineFromFWH Like "Format*" Then
                            'We will ignore this line
                        ElseIf sLineFromFWH Like "Record*" Then
                            ' Each Record line adds one empty slot for the attributes of that
                            ' record type.
                            ReDim Preserve sRecordTypeArray(sRecordTypeArray.GetUpperBound(0) + 1)
                        ElseIf sLineFromFWH Like "Comment*" Then
                            'We will ignore these lines
                        ElseIf sLineFromFWH Like "Attribute*" Then
                            'This has both hidden and displayed attributes, along with
                            'the actual value.  We just want the values.

                            sLineFromFWH = sLineFromFWH.Substring(sLineFromFWH.IndexOf(":") + 1).Trim
                            sLineFromFWH = sLineFromFWH.Substring(0, sLineFromFWH.IndexOf(" ")).Trim
                            If sRecordTypeArray(sRecordTypeArray.GetUpperBound(0)) = "" Then
                                sRecordTypeArray(sRecordTypeArray.GetUpperBound(0)) = sLineFromFWH
                            Else
                                sRecordTypeArray(sRecordTypeArray.GetUpperBound(0)) = sRecordTypeArray(sRecordTypeArray.GetUpperBound(0)) & "|" & sLineFromFWH
                            End If
                        ElseIf sLineFromFWH Like "Map*" Then
                            'This has a map number and value.  This
                            'will typically be a Description label on an Array Data Set Type.
                            sLineFromFWH = sLineFromFWH.Substring(sLineFromFWH.IndexOf(":") + 1).Trim
                            sLineFromFWH = sLineFromFWH.Substring(sLineFromFWH.IndexOf(" ") + 1).Trim.Replace("""", "")
                            sRecordTypeArray(sRecordTypeArray.GetUpperBound(0)) = sRecordTypeArray(sRecordTypeArray.GetUpperBound(0)) & "~" & sLineFromFWH
                        ElseIf sLineFromFWH Like "End_Header*" Then
                            'We will ignore this line
                        Else
                            ' A numeric first token is the record number. A change of record loads
                            ' that record's field names into sHeatTag; the number indexes the slot
                            ' created by the matching Record line.
                            If IsNumeric(sLineFromFWH.Substring(0, sLineFromFWH.IndexOf(" "))) Then
                                'We need to save this keyword as an index, since we need to keep track of what type of data array
                                'this record contains.
                                If Int(sLineFromFWH.Substring(0, sLineFromFWH.IndexOf(" "))) <> lRecordNumber Then
                                    lRecordNumber = Int(sLineFromFWH.Substring(0, sLineFromFWH.IndexOf(" ")))
                                    sHeatTag = ParseString(sRecordTypeArray(lRecordNumber), "|", lNodeDataLength, True)
                                End If
                            End If
                            ' One result slot per field name. A data line with more values than
                            ' fields makes the assignment fail.
                            sResult = New String(sHeatTag.GetUpperBound(0)) {}
                            'we are at the part of the line that contains the data.
                            sLineFromFWH = sLineFromFWH.Substring(sLineFromFWH.IndexOf(" ")).Trim
                            x = 0
                            ' Values are quoted strings or space-separated tokens. For example,
                            ' '"ABC DEF" 12 3.5' gives 'ABC DEF', '12' and '3.5'. An opening quote
                            ' with no closing quote takes the rest of the line.
                            Do
                                'we need to determine if the first character is the quotation mark indicating the begin of a string
                                If sLineFromFWH Like """*" Then
                                    If sLineFromFWH.IndexOf("""", 1) = -1 Then
                                        'We should have a description from here to the end of the string if the file was formatted properly
                                        sSearchResult = sLineFromFWH
                                        sResult(x) = sSearchResult
                                        Exit Do
                                    Else
                                        'get the array value, then we will move to the next value.
                                        sSearchResult = sLineFromFWH.Substring(1, sLineFromFWH.IndexOf("""", 1) - 1).Replace("""", "").Trim
                                        sResult(x) = sSearchResult
                                        sLineFromFWH = sLineFromFWH.Substring(sLineFromFWH.IndexOf("""", 1) + 1).Trim
                                    End If
                                Else
                                    'we have a normal number entry.  The end of the value will either be a space or it will
                                    'be the end of the string.
                                    If sLineFromFWH.IndexOf(" ") = -1 Then
                                        sSearchResult = sLineFromFWH
                                        sResult(x) = sSearchResult
                                        Exit Do
                                    Else
                                        sSearchResult = sLineFromFWH.Substring(0, sLineFromFWH.IndexOf(" ")).Trim.Replace("""", "")
                                        sResult(x) = sSearchResult
                                        sLineFromFWH = sLineFromFWH.Substring(sLineFromFWH.IndexOf(" ")).Trim
                                    End If
                                End If
                                x += 1
                            Loop
                            sTransientArray = ""
                            sNodeName = ""
                            sSubModelName = ""
                            ' Each value is routed by its field name. Enumerated fields look up
                            ' their label in the '~' list, and value fields fill sTransientArray.
                            For x = 0 To sResult.GetUpperBound(0)
                                sHeatElem = ParseString(sHeatTag(x), "~", lNodeDataLength, True)
                                Select Case sHeatElem(0)
                                    ' A new Time value registers a timestep and restarts the row
                                    ' cursor. Records for one time must therefore appear together
                                    ' and in the same order as in the first time.
                                    Case "Time"
                                        sCurrentTransientTimeStamp = sResult(x)
                                        If sLastTransientTimeStamp <> sCurrentTransientTimeStamp Or IsNothing(sLastTransientTimeStamp) Then
                                            If IsNothing(sLastTransientTimeStamp) Then
                                                sLastTransientTimeStamp = sResult(x)
                                            Else
                                                sLastTransientTimeStamp = sCurrentTransientTimeStamp
                                            End If
                                            TimeSteps(NoTimesteps) = sCurrentTransientTimeStamp
                                            NoTimesteps += 1
                                            lNodeListIndex = 0
                                        End If
                                    ' Enumeration values count from 1, matching the labels that
                                    ' follow the field name at index 0 in sHeatElem.
                                    Case "Model_Name"
                                        If IsNumeric(sResult(x)) Then
                                            sSubModelName = sHeatElem(CInt(sResult(x)))
                                        Else
                                            MsgBox("Non-numeric value detected where enumeration expected for " & sHeatElem(0))
                                        End If

                                    Case "Type"
                                        If IsNumeric(sResult(x)) Then
                                            sType = sHeatElem(CInt(sResult(x)))
                                        Else
                                            MsgBox("Non-numeric value detected where enumeration expected for " & sHeatElem(0))
                                        End If

                                    Case "Node_Number"
                                        sNodeName = sResult(x)
                                    Case "Capacitance"
                                        If SourceParameter = "C" Then
                                            sTransientArray = sResult(x)
                                        End If
                                    Case "Temperature"
                                        If SourceParameter = "T" Then
                                            sTransientArray = sResult(x)
                                        End If
                                    ' Under Q the four heat source fields are added together as
                                    ' they occur. Under QA, QE, QS or QI only the matching field
                                    ' is kept.
                                    Case "Total_Albedo_Heat_Source"
                                        If SourceParameter = "QA" Then
                                            sTransientArray = sResult(x)
                                        End If

                                        'If the source is HeatRate then we need to add all the data arrays together...
                                        If SourceParameter = "Q" And sTransientArray = "" Then
                                            sTransientArray = sResult(x)
                                        ElseIf SourceParameter = "Q" And IsNumeric(sResult(x)) Then
                                            sTransientArray = Trim(Str(CDbl(sTransientArray) + CDbl(sResult(x))))
                                        Else
                                            If SourceParameter = "Q" Then
                                                MsgBox("Non Numeric value detected for " & sHeatTag(x))
                                            End If
                                        End If

                                    Case "Total_Earth_Heat_Source"
                                        If SourceParameter = "QE" Then
                                            sTransientArray = sResult(x)
                                        End If

                                        'If the source is HeatRate then we need to add all the data arrays together...
                                        If SourceParameter = "Q" And sTransientArray = "" Then
                                            sTransientArray = sResult(x)
                                        ElseIf SourceParameter = "Q" And IsNumeric(sResult(x)) Then
                                            sTransientArray = Trim(Str(CDbl(sTransientArray) + CDbl(sResult(x))))
                                        Else
                                            If SourceParameter = "Q" Then
                                                MsgBox("Non Numeric value detected for " & sHeatTag(x))
                                            End If
                                        End If

                                    Case "Total_Solar_Heat_Source"
                                        If SourceParameter = "QS" Then
                                            sTransientArray = sResult(x)
                                        End If

                                        'If the source is HeatRate then we need to add all the data arrays together...
                                        If SourceParameter = "Q" And sTransientArray = "" Then
                                            sTransientArray = sResult(x)
                                        ElseIf SourceParameter = "Q" And IsNumeric(sResult(x)) Then
                                            sTransientArray = Trim(Str(CDbl(sTransientArray) + CDbl(sResult(x))))
                                        Else
                                            If SourceParameter = "Q" Then
                                                MsgBox("Non Numeric value detected for " & sHeatTag(x))
                                            End If
                                        End If

                                    Case "Total_Internal_Heat_Source"
                                        If SourceParameter = "QI" Then
                                            sTransientArray = sResult(x)
                                        End If

                                        'If the source is HeatRate then we need to add all the data arrays together...
                                        If SourceParameter = "Q" And sTransientArray = "" Then
                                            sTransientArray = sResult(x)
                                        ElseIf SourceParameter = "Q" And IsNumeric(sResult(x)) Then
                                            sTransientArray = Trim(Str(CDbl(sTransientArray) + CDbl(sResult(x))))
                                        Else
                                            If SourceParameter = "Q" Then
                                                MsgBox("Non Numeric value detected for " & sHeatTag(x))
                                            End If
                                        End If

                                    Case "Model_Name_For_Conductors"
                                        If IsNumeric(sResult(x)) Then
                                            sSubModelName = sHeatElem(CInt(sResult(x)))
                                        Else
                                            MsgBox("Non-numeric value detected where enumeration expected for " & sHeatElem(0))
                                        End If

                                    Case "Model_Name_From_Node"
                                        If IsNumeric(sResult(x)) Then
                                            sFromModel = sHeatElem(CInt(sResult(x)))
                                        Else
                                            MsgBox("Non-numeric value detected where enumeration expected for " & sHeatElem(0))
                                        End If

                                    Case "Model_Name_To_Node"
                                        If IsNumeric(sResult(x)) Then
                                            sToModel = sHeatElem(CInt(sResult(x)))
                                        Else
                                            MsgBox("Non-numeric value detected where enumeration expected for " & sHeatElem(0))
                                        End If

                                    Case "From_Node"
                                        sFromNode = sResult(x)
                                    Case "To_Node"
                                        sToNode = sResult(x)
                                    Case "Value"
                                        sTransientArray = sResult(x)
                                End Select
                            Next
                            ' A line that filled no value field adds nothing. Rows are named
                            ' submodel.node, or type(from,to) for G parameters.
                            If sTransientArray <> "" Then
                                If NoTimesteps = 1 And Not SourceParameter.Substring(0, 1) = "G" Then
                                    NodeList(lNodeListIndex) = sSubModelName & "." & sNodeName
                                    CSVData(lNodeListIndex) = sTransientArray
                                    lNodeListIndex += 1
                                    NoNodes = lNodeListIndex
                                ElseIf NoTimesteps = 1 And SourceParameter.Substring(0, 1) = "G" Then
                                    NodeList(lNodeListIndex) = sType & "(" & sFromNode & "," & sToNode & ")"
                                    CSVData(lNodeListIndex) = sTransientArray
                                    lNodeListIndex += 1
                                    NoNodes = lNodeListIndex
                                ElseIf NodeList(lNodeListIndex) = sSubModelName & "." & sNodeName And Not SourceParameter.Substring(0, 1) = "G" Then
                                    CSVData(lNodeListIndex) &= "," & sTransientArray
                                    lNodeListIndex += 1
                                ElseIf NodeList(lNodeListIndex) = sType & "(" & sFromNode & "," & sToNode & ")" And SourceParameter.Substring(0, 1) = "G" Then
                                    CSVData(lNodeListIndex) &= "," & sTransientArray
                                    lNodeListIndex += 1
                                Else
                                    Stop
                                End If
                            End If
                        End If

                    Else
                        ' Plain tables: Space collapses runs of spaces and then uses commas, and
                        ' Tab uses commas. The first line with a comma is the header and the
                        ' others are rows.
                        If SourceFormat = "CSV" Or SourceFormat = "Space" Or SourceFormat = "Tab" Then
                            If SourceFormat = "Space" Then
                                Do Until sLineFromFWH.IndexOf("  ") = -1
                                    sLineFromFWH = ReplaceString(sLineFromFWH, "  ", " ")
                                Loop
                                sLineFromFWH = sLineFromFWH.Replace(" ", ",")
                            ElseIf SourceFormat = "Tab" Then
                                sLineFromFWH = sLineFromFWH.Replace(vbTab, ",")
                            End If
                            If Not sLineFromFWH.IndexOf(",") = -1 Then
                                sTmpArray = ParseString(sLineFromFWH, ",", lNodeDataLength, True)
                                ' The header's fields after the first are the timestep labels. For
                                ' example, 'Node,0,60,120' gives three timesteps. lNodeListIndex
                                ' set to 1 only marks that the header has been read.
                                If lNodeListIndex = 0 Then
                                    'This is the Header Line, so we know that the first parameter is Time.
                                    ReDim TimeSteps(lNodeDataLength - 1)
                                    NoTimesteps = lNodeDataLength - 1
                                    For x = 1 To lNodeDataLength - 1
                                        TimeSteps(x - 1) = sTmpArray(x)
                                    Next
                                    lNodeListIndex = 1
                                Else
                                    'Must really want that parameter data, so add it to the array...
                                    If Not sLineFromFWH.IndexOf(",") = -1 Then
                                        ' The first field is the row name and the rest of the line
                                        ' is stored as is. For example, 'N1,20,21,22' gives row
                                        ' 'N1' with '20,21,22'.
                                        NodeList(NoNodes) = sLineFromFWH.Substring(0, sLineFromFWH.IndexOf(","))
                                        CSVData(NoNodes) = sLineFromFWH.Substring(sLineFromFWH.IndexOf(",") + 1)
                                        NoNodes += 1
                                    End If
                                End If
                            End If
                        End If
                    End If
                End If

            End If
            ' The arrays grow while the cursor plus any pending offset is still 100 rows short of
            ' the end, because a single line can write many rows.
            If lNodeListIndex + lTransientArrayRows + 100 > NodeList.GetUpperBound(0) Then
                ReDim Preserve NodeList(NodeList.GetUpperBound(0) + 10000)
                ReDim Preserve NodeTypeList(NodeList.GetUpperBound(0))
                ReDim Preserve CSVData(NodeList.GetUpperBound(0))
            End If
            If NoTimesteps + 1 > TimeSteps.GetUpperBound(0) Then ReDim Preserve TimeSteps(TimeSteps.GetUpperBound(0) + 1000)
            ' The progress value moves in 5-percent steps. CByte rounds the percentage and fails
            ' for values above 255.
            If CByte(CurrentBytes / TotalBytes * 100) >= ShowProgress + iBlockSize Then
                ShowProgress = ShowProgress + iBlockSize
            End If
        Loop
        sLocation = "Done reading File"
        If Not IsNothing(sLogFile) Then
            sLogFile.WriteLine(sLocation)
        End If
        If DebugDataset Then MsgBox(sLocation)

        ' TSS timesteps come from the single comma-led time list with 'SS' put in front. For
        ' example, ',0,60' becomes 'SS', '0', '60', matching the steady value placed first in each
        ' row.
        If SourceFormat = "TSS" Then
            sLocation = "Adding Steady State Values for TSS"
            If Not IsNothing(sLogFile) Then
                sLogFile.WriteLine(sLocation)
            End If
            If DebugDataset Then MsgBox(sLocation)
            TimeSteps(0) = "SS" & TimeSteps(0)
            sTmpArray = ParseString(TimeSteps(0), ",", lNodeDataLength, True)
            ReDim TimeSteps(lNodeDataLength - 1)
            For x = 0 To lNodeDataLength - 1
                TimeSteps(x) = sTmpArray(x)
            Next
            NoTimesteps = lNodeDataLength
        ElseIf SourceFormat = "Desktop" Then
            If bFoundAreaUnits = True Then
                'if sparameter is any of QS*, QA* and QE*, then only combined data is available.
                If SourceParameter Like "Q[SAE]*" Then
                    MsgBox("A source parameter of " & SourceParameter & " was requested, but only combined data was found." & vbCrLf & "Please reoutput Desktop data as separate Solar, Albedo and Planet arrays if needed." & vbCrLf & "SourceParameter changed to Q" & IIf(SourceParameter.IndexOf("""") <> -1, """", ""))
                    SourceParameter = "Q" & IIf(SourceParameter.IndexOf("""") <> -1, """", "")
                End If

                ' Relabelling stops at the first empty name, which ends the filled rows.
                For x = 0 To NodeList.GetUpperBound(0)
                    If Not (IsNothing(NodeList(x)) Or NodeList(x) = "") Then
                        NodeList(x) = "TOTAL." & NodeList(x).Substring(NodeList(x).IndexOf(".") + 1)
                    Else
                        Exit For
                    End If
                Next
            End If

            ' Desktop timesteps are 'SS' followed by the time array, and NoTimesteps receives
            ' their count from ParseString.
            sTmpArray = ParseString("SS," & sTimeArray, ",", NoTimesteps, True)
            ReDim TimeSteps(NoTimesteps - 1)
            For x = 0 To NoTimesteps - 1
                TimeSteps(x) = sTmpArray(x)
            Next
            ' With both average heating and node storage lists present, the steady column comes
            ' from them (LoadQ). Otherwise it is built from the companion .hrl file.
            If sAverageHeating <> "" And sRelativeNodeStorage <> "" Then
                sLocation = "Adding Steady State Values for Desktop - LoadQ"
                If Not IsNothing(sLogFile) Then
                    sLogFile.WriteLine(sLocation)
                End If
                If DebugDataset Then MsgBox(sLocation)

                ' Non-numeric entries name a subtotal, and numeric ones become subtotal.number,
                ' packed to the front. For example, 'PANEL,1,2,BOX,5' gives 'PANEL.1', 'PANEL.2'
                ' and 'BOX.5'.
                sNodeNames = ParseString(sRelativeNodeStorage, ",", lNodeCount, True)
                lNodeListIndex = 0
                For x = 0 To lNodeCount - 1
                    If IsNumeric(sNodeNames(x)) Then
                        sNodeNames(lNodeListIndex) = sCurrentSubtotal & "." & sNodeNames(x)
                        lNodeListIndex += 1
                    Else
                        sCurrentSubtotal = sNodeNames(x)
                    End If
                Next
                ReDim Preserve sNodeNames(lNodeListIndex - 1)
                sScaleFactors = ParseString(sScaleFactor, ",", lNodeCount, True)
                sHeatValues = ParseString(sAverageHeating, ",", lNodeCount, True)
                lOmittedNodesCount = 0
                ' Nodes with zero average heating are dropped and later rows shift up. For
                ' example, heats '0,2.5,4' fill rows 0 and 1 with 2.5 and 4, and NoNodes ends as
                ' 2.
                For x = 0 To lNodeCount - 1
                    If CSng(sHeatValues(x)) = 0 Then
                        lOmittedNodesCount += 1
                    Else
                        NodeList(x - lOmittedNodesCount) = sNodeNames(x)
                        ' Scale factors apply only when their count matches the heat values. The
                        ' steady value is then placed in front of the row's transient values.
                        If lNodeCount - 1 = sScaleFactors.GetUpperBound(0) Then
                            CSVData(x - lOmittedNodesCount) = (CDbl(sHeatValues(x)) * CDbl(sScaleFactors(x))).ToString.Trim & "," & CSVData(x - lOmittedNodesCount)
                        Else
                            CSVData(x - lOmittedNodesCount) = sHeatValues(x) & "," & CSVData(x - lOmittedNodesCount)
                        End If
                    End If
                Next
                NoNodes = lNodeCount - lOmittedNodesCount
            Else
                sLocation = "Adding Steady State Values for Desktop - DA11MC"
                If Not IsNothing(sLogFile) Then
                    sLogFile.WriteLine(sLocation)
                End If
                If DebugDataset Then MsgBox(sLocation)
                'first, we need to reopen the file and read in the HRL file created through the DA11MC calls.

                sHRLFile = oFSO.GetParentFolderName(SourceFile) & "\" & oFSO.GetBaseName(SourceFile) & ".hrl"
                If Not oFSO.FileExists(sHRLFile) Then
                    MsgBox("Dataset File " & sHRLFile & " not found for " & SheetName)
                    Return
                End If
                sLocation = "Opening TextStream"
                If DebugDataset Then MsgBox(sLocation)
                TotalBytes = oFSO.GetFile(sHRLFile).Size
                goStream = New System.IO.StreamReader(sHRLFile)
                CurrentBytes = 0
                ShowProgress = 5
                sLocation = "TextStream Opened"
                If DebugDataset Then MsgBox(sLocation)
                sLineFromHRL = ""
                lNodeListIndex = 0
                lDataIndex = 0
                ' The loop reads one line ahead: sLineFromHRL holds the next physical line, so
                ' continuation lines can be joined onto the current one before it is processed.
                ' The first pass processes the empty starting line.
                Do
                    sLineFromFWH = sLineFromHRL
                    If IsNothing(sLineFromFWH) Then
                        Exit Do
                    End If
                    sLineFromHRL = goStream.ReadLine
                    If Not IsNothing(sLineFromHRL) Then
                        'append the continuation lines to the current record
                        Do While sLineFromHRL.Length > 6 AndAlso ((sLineFromHRL.Substring(0, 1).ToUpper = "M" Or sLineFromHRL.Substring(0, 1).ToUpper = " ") And (sLineFromHRL.Substring(5, 1) <> " " And sLineFromHRL.Substring(5, 1) <> "0"))
                            sLineFromFWH &= sLineFromHRL.Substring(6)
                            sLineFromHRL = goStream.ReadLine
                        Loop
                    End If

                    If IsNothing(sLineFromFWH) Then
                        Exit Do
                    End If

                    ' The first character is the leading column and is dropped before matching.
                    ' For example, 'M     A.Q1 = 2.0' becomes 'A.Q1 = 2.0'.
                    If sLineFromFWH.Length > 1 Then
                        sLineFromFWH = sLineFromFWH.Substring(1).Trim

                        If sLineFromFWH = "" Then
                            'Do nothing
                        ElseIf sLineFromFWH = "IF(NSOL .GT. 1) THEN" Then
                            bIsNSOLBlock = True
                            lDataIndex = 0
                            lNodeListIndex = 0
                            ReDim oCVArray(0)
                            ReDim oSHFArray(0)
                            ReDim sParamValue(0)
                        ElseIf sLineFromFWH = "ELSE" Then
                            bIsNSOLBlock = False
                            lDataIndex = 0
                            lNodeListIndex = 0
                        ElseIf sLineFromFWH = "ENDIF" Then
                            ReDim Preserve NodeList(lNodeListIndex - 1)
                            ReDim Preserve CSVData(lNodeListIndex - 1)
                            NoNodes = lNodeListIndex

                        ElseIf sLineFromFWH.Substring(0).Trim Like "CALL DA11MC*" And bIsNSOLBlock Then
                            sTmpArray = ParseString(sLineFromFWH, ",", lNodeCount, True)
                            If Not IsNumeric(sTmpArray(4)) Then
                                MsgBox("Illegal format found in CALL DA11MC..." & sTmpArray(4))
                            Else
                                'We need the Multiplicative factor.
                                dCVMult = CDbl(sTmpArray(4))

                                If SourceParameter.IndexOf("""") <> -1 Then
                                    dCVMult = 1.0
                                End If

                                sTmpArray = ParseString(CSVData(lDataIndex), ",", lNodeCount, True)
                                CSVData(lDataIndex) = ""

                                ' For a single-component request, rows whose name lacks that
                                ' component's prefix become zeros. For example, a QS request
                                ' zeroes an 'ALBEDO.N1' row.
                                For x = 0 To lNodeCount - 1
                                    If Not (SourceParameter = "Q" Or SourceParameter = "Q""") Then
                                        If SourceParameter Like "QS*" Then
                                            If Not (NodeList(lDataIndex) Like "SOLAR*") Then
                                                sTmpArray(x) = "0.0"
                                            End If
                                        Else
                                            If SourceParameter Like "QA*" Then
                                                If Not (NodeList(lDataIndex) Like "ALBEDO*") Then
                                                    sTmpArray(x) = "0.0"
                                                End If
                                            Else
                                                If SourceParameter Like "QE*" Then
                                                    If Not (NodeList(lDataIndex) Like "EARTH*") Then
                                                        sTmpArray(x) = "0.0"
                                                    End If
                                                End If
                                            End If
                                        End If
                                    End If
                                    ' Values are rebuilt with a leading comma, which the next step
                                    ' removes. For example, multiplier 2 turns '1.0,3.0' into
                                    ' '2,6'.
                                    CSVData(lDataIndex) = CSVData(lDataIndex) & "," & (dCVMult * CDbl(sTmpArray(x))).ToString
                                Next
                                CSVData(lDataIndex) = CSVData(lDataIndex).Substring(1)

                                'Here is where we need to test if there are multiple data sources in the Parameter.  CV and SHF
                                If oCVArray(0) = "" Then
                                    oCVArray = ParseString(CSVData(lDataIndex), ",", lNodeCount, True)
                                Else
                                    If oSHFArray(0) = "" Then
                                        oSHFArray = ParseString(CSVData(lDataIndex), ",", lNodeCount, True)
                                    Else
                                        If sParamValue(0) = "" Then
                                            sParamValue = ParseString(CSVData(lDataIndex), ",", lNodeCount, True)
                                        End If
                                    End If
                                End If
                            End If
                            lDataIndex += 1
                        ElseIf sLineFromFWH.IndexOf("=") <> -1 And bIsNSOLBlock Then
                            sSubTotalLabel = sLineFromFWH.Substring(1, sLineFromFWH.IndexOf("=") - 1).Trim

                            ' These checks treat an array whose upper bound is 0 as not filled,
                            ' because each group starts with a one-element empty array.
                            If oCVArray.GetUpperBound(0) = 0 Then
                                'There should be at least one entry in the CVData array before any data is added.
                                MsgBox("No entries detected for transient...")
                            End If
                            ' The second and third arrays are added to the first only when their
                            ' lengths match. For example, '1,2' plus '0.5,0.5' gives '1.5,2.5'.
                            If oSHFArray.GetUpperBound(0) <> 0 Then
                                If oSHFArray.GetUpperBound(0) = oCVArray.GetUpperBound(0) Then
                                    'if the SHF is defined, then we need to add the SHF to the storage data rate for plotting and reporting purposes.
                                    For x = 0 To oCVArray.GetUpperBound(0)
                                        If Not IsNumeric(oCVArray(x)) Then
                                            MsgBox("Non-numeric value detected..." & oCVArray(x))
                                        End If
                                        If Not IsNumeric(oSHFArray(x)) Then
                                            MsgBox("Non-numeric value detected..." & oSHFArray(x))
                                        End If
                                        oCVArray(x) = CDbl(oCVArray(x)) + CDbl(oSHFArray(x))
                                    Next
                                Else
                                    'Only one of the arrays has been initialized perhaps.
                                    MsgBox("Inconsistent array dimensions detected")
                                End If
                                If sParamValue.GetUpperBound(0) <> 0 Then
                                    If sParamValue.GetUpperBound(0) = oCVArray.GetUpperBound(0) Then
                                        For x = 0 To oCVArray.GetUpperBound(0)
                                            If Not IsNumeric(oCVArray(x)) Then
                                                MsgBox("Non-numeric value detected..." & oCVArray(x))
                                            End If
                                            If Not IsNumeric(sParamValue(x)) Then
                                                MsgBox("Non-numeric value detected..." & sParamValue(x))
                                            End If
                                            oCVArray(x) = CDbl(oCVArray(x)) + CDbl(sParamValue(x))
                                        Next
                                    Else
                                        MsgBox("Inconsistent array dimensions detected")
                                    End If
                                End If
                            End If

                            'Commit the last subtotal and array to the actual data arrays
                            CSVData(lNodeListIndex) = ""
                            For x = 0 To oCVArray.GetUpperBound(0)
                                CSVData(lNodeListIndex) = CSVData(lNodeListIndex) & IIf(CSVData(lNodeListIndex) = "", "", ",") & oCVArray(x).ToString
                            Next
                            lNodeListIndex += 1
                            ReDim oCVArray(0)
                            ReDim oSHFArray(0)
                            ReDim sParamValue(0)
                        ElseIf sLineFromFWH.IndexOf("=") <> -1 And sLineFromFWH.IndexOf(".Q") <> -1 And Not bIsNSOLBlock Then
                            dSolar = 0.0
                            dAlbedo = 0.0
                            dPlanet = 0.0
                            sSubTotalLabel = sLineFromFWH.Substring(0, sLineFromFWH.IndexOf("=") - 1).Trim.Replace(".Q", ".")

                            ' Operators and parentheses become commas, so the right side becomes a
                            ' list of numbers and component names.
                            sLineFromFWH = sLineFromFWH.Replace("=", ",").Replace("*", ",").Replace(" +", ",").Replace("(", "").Replace(")", "")

                            sTmpArray = ParseString(sLineFromFWH, ",", lNodeCount, True)
                            ' An odd field count takes the last field as the multiplier, except
                            ' for flux parameters. With exactly three fields the third is taken as
                            ' the solar value.
                            If lNodeCount Mod 2 = 1 And SourceParameter.IndexOf("""") = -1 Then
                                dCVMult = CDbl(sTmpArray(lNodeCount - 1))
                            Else
                                dCVMult = 1.0
                            End If

                            If lNodeCount = 3 Then
                                dSolar = CDbl(sTmpArray(2))
                            End If
                            ' Each STEST, ATEST or PTEST field adds the field before it, times the
                            ' multiplier, to that component. For example, '2.0,STEST,1.5,STEST'
                            ' with multiplier 1 gives solar 3.5.
                            For x = 3 To lNodeCount - 1
                                If sTmpArray(x) = "STEST" Then
                                    dSolar += dCVMult * CDbl(sTmpArray(x - 1))
                                End If
                                If sTmpArray(x) = "ATEST" Then
                                    dAlbedo += dCVMult * CDbl(sTmpArray(x - 1))
                                End If
                                If sTmpArray(x) = "PTEST" Then
                                    dPlanet += dCVMult * CDbl(sTmpArray(x - 1))
                                End If
                            Next x
                            ' The requested component, or the sum for Q, goes in front of the
                            ' row's transient values as its steady value.
                            If SourceParameter = "Q" Or SourceParameter = "Q""" Then
                                CSVData(lNodeListIndex) = (dSolar + dAlbedo + dPlanet).ToString & "," & CSVData(lNodeListIndex)
                            Else
                                If SourceParameter = "QS" Or SourceParameter = "QS""" Then
                                    CSVData(lNodeListIndex) = dSolar.ToString & "," & CSVData(lNodeListIndex)
                                Else
                                    If SourceParameter = "QA" Or SourceParameter = "QA""" Then
                                        CSVData(lNodeListIndex) = dAlbedo.ToString & "," & CSVData(lNodeListIndex)
                                    Else
                                        If SourceParameter = "QE" Or SourceParameter = "QE""" Then
                                            CSVData(lNodeListIndex) = dPlanet.ToString & "," & CSVData(lNodeListIndex)
                                        End If
                                    End If
                                End If
                            End If
                            NodeList(lNodeListIndex) = sSubTotalLabel
                            lNodeListIndex += 1
                        End If
                    End If
                Loop
                goStream.Close()
            End If
        End If

        ' A run with only one label never reached the point where NoNodes is taken from the
        ' cursor, so it is taken here, including any pending offset for ESATBL and Q[RAISE]. An
        ' empty label becomes 'SS'.
        If NoTimesteps = 1 Then
            NoNodes = lNodeListIndex
            If SourceFormat = "ESATBL" Or sParameterName = "Q[RAISE]" Then
                NoNodes = lNodeListIndex + lTransientArrayRows
            End If
            If TimeSteps(0) = "" Then
                TimeSteps(0) = "SS"
            End If
        End If
        If SourceFormat = "ESABLK" And SourceParameter Like "G*" Then
            'We have to parse through the Conductor definitions and spell out all the Z names.
            sLocation = "Replacing ESATAN Z references with actual Submodel paths"
            If Not IsNothing(sLogFile) Then
                sLogFile.WriteLine(sLocation)
            End If
            If DebugDataset Then MsgBox(sLocation)
            For x = 0 To NoNodes - 1
                ' Commas inside conductor names become semicolons, so the names do not split
                ' columns in comma-separated output.
                NodeList(x) = NodeList(x).Replace(",", ";")
                ' Every "Z" left in a conductor name must start a key followed by a colon. A
                ' "Z" without a colon after it makes Substring throw. The matched key and its
                ' colon become the submodel name stored after the key and a dot. An unknown
                ' key shows a message and leaves the rest of that name as it is.
                Do Until NodeList(x).IndexOf("Z") = -1
                    'Find out if Z is valid, and if so, replace it with the SubModelKey value.
                    sKeyCode = NodeList(x).Substring(NodeList(x).IndexOf("Z"))
                    sKeyCode = sKeyCode.Substring(0, sKeyCode.IndexOf(":"))
                    For lIndex = 0 To SubModelIndex
                        If sKeyCode = SubModelKeys(lIndex) Then
                            NodeList(x) = ReplaceString(NodeList(x), sKeyCode & ":", SubModelKeys(lIndex + 1) & ".")
                            Exit For
                        End If
                    Next lIndex
                    If lIndex > SubModelIndex Then
                        MsgBox(sKeyCode & " not found in Esatan Submodel Key Codes!")
                        Exit Do
                    End If
                Loop
            Next x

        End If
        ' The reader is closed and released here, so the later IsNothing test finds it already
        ' gone.
        goStream.Close()
        goStream = Nothing
        oFSO = Nothing

        sLocation = "Redimensioning the Data Arrays"
        If Not IsNothing(sLogFile) Then
            sLogFile.WriteLine(sLocation)
        End If
        If DebugDataset Then MsgBox(sLocation)
        ' Arrays are trimmed to their counts. ReDim to an upper bound of -1 leaves an empty array
        ' when a count is zero.
        If ValidDataSet = ValidData.AllData Then
            ReDim Preserve CSVData(NoNodes - 1)
        End If
        If ValidDataSet <> ValidData.TimestepsOnly Then
            ReDim Preserve NodeList(NoNodes - 1)
            ReDim Preserve NodeTypeList(NoNodes - 1)
        End If
        If ValidDataSet <> ValidData.NodesOnly Then
            ReDim Preserve TimeSteps(NoTimesteps - 1)
        End If

        ' Last-cycle detection uses the numeric TimeSteps labels and is skipped for parameter L.
        If sParameterName <> "L" Then
            'The following code will use the timestep values to figure out where the intended "Last Cycle" occurs.
            sLocation = "Defining Last Cycle and Output TImesteps"
            If Not IsNothing(sLogFile) Then
                sLogFile.WriteLine(sLocation)
            End If
            If DebugDataset Then MsgBox(sLocation)
            ' Detection runs only when SSIndex is -1 and a cycle bound is unset, so bounds set
            ' before the call are kept.
            If SSIndex = -1 And (LastCycleStart = -1 Or LastCycleEnd = -1) Then
                SSIndex = -1
                SSIndexFiltered = -1
                LastCycleStart = -1
                LastCycleStartFiltered = -1
                LastCycleEnd = -1
                LastCycleEndFiltered = -1

                'Setting the OutputTimeStepsBool array to all True.
                If Not ValidDataSet = ValidData.TimestepsOnly Then
                    ReDim OutputTimeStepsBool(NoTimesteps - 1)
                    ReDim OutputTimeSteps(NoTimesteps - 1)
                    For x = NoTimesteps - 1 To 0 Step -1
                        OutputTimeStepsBool(x) = True
                        OutputTimeSteps(x) = TimeSteps(x)
                    Next
                    NoOutputTimeSteps = NoTimesteps
                    ' The scan runs from the last label backwards. For example, labels SS,0,60,120
                    ' give LastCycleEnd 3, then LastCycleStart 1 when SS is reached at index 0,
                    ' with SSIndex 0.
                    For x = NoTimesteps - 1 To 0 Step -1
                        If LastCycleEnd = -1 Then
                            'This will be the first point encountered and will be set to the last time point by default.
                            If IsNumeric(TimeSteps(x)) Then
                                LastCycleEnd = x
                                LastCycleEndFiltered = x
                            Else
                                'this simply means that something other than transient data was found, and there is no
                                'Last Cycle as defined.
                                LastCycleEnd = -1
                                LastCycleStart = -1
                                LastCycleEndFiltered = -1
                                LastCycleStartFiltered = -1
                                SSIndex = x
                                SSIndexFiltered = x
                                Exit For
                            End If
                        ElseIf LastCycleStart = -1 AndAlso IsNumeric(TimeSteps(x)) Then
                            'first make sure that the next item is also transient data
                            If x > 0 AndAlso IsNumeric(TimeSteps(x - 1)) Then
                                'Make sure that lastcyclestart is marking the smallest time value in the cycle
                                If CSng(TimeSteps(x)) < CSng(TimeSteps(x - 1)) Then
                                    LastCycleStart = x
                                    LastCycleStartFiltered = x
                                End If
                            ElseIf x = 0 And IsNumeric(TimeSteps(x)) Then
                                'if the very first entry is transient data, then either it
                                'includes the last cycle or the last cycle is incomplete.
                                LastCycleStart = x
                                LastCycleStartFiltered = x
                                SSIndex = -1
                                SSIndexFiltered = -1
                            End If
                        Else
                            'need to locate the SS entry corresponding to the first
                            'entry in the LastCycleStart entry.
                            If TimeSteps(x).ToUpper = "SS" Then
                                If LastCycleStart = -1 And LastCycleEnd <> -1 Then
                                    LastCycleStart = x + 1
                                End If
                                'Find the first value after the SS line that is set to True and set LastCycleStartFiltered to it
                                For lIndex = x + 1 To OutputTimeSteps.GetUpperBound(0)
                                    If OutputTimeStepsBool(lIndex) = True Then
                                        LastCycleStartFiltered = lIndex
                                        Exit For
                                    End If
                                Next lIndex

                                SSIndex = x
                                SSIndexFiltered = x
                                Exit For

                            End If
                        End If
                    Next x
                End If
            End If
        End If

        If Not IsNothing(goStream) Then goStream.Close()

        ' Collected warnings, such as non-convergence, mark the run as having errors. They are
        ' written to the log only when one is open.
        If sOutput <> "" Then
            ToCSV.ErrorEncountered = True
            If Not IsNothing(sLogFile) Then
                MsgBox("Warnings encountered during processing.  Please check log file")
                sLogFile.WriteLine("Warnings encountered during processing:" & sOutput)
            End If
        End If
        ' Normal completion leaves here, so the handler below runs only after a jump from On
        ' Error.
        Exit Sub
' The handler reports the last checkpoint and the last line read, sets ToCSV.ErrorEncountered and
' exits. Whatever the arrays held at the time of the error is left in place.
ErrorHandler:
        MsgBox("Error occurred in GetCSVData method on DataSet " & SheetName & vbCrLf & "Last known checkpoint was " & sLocation & vbCrLf & "Last InputStr was " & vbCrLf & sLineFromFWH & vbCrLf & Err.Description & vbCrLf & "at line number " & Err.Erl)
        If Not IsNothing(sLogFile) Then sLogFile.WriteLine("Error occurred in GetCSVData method on DataSet " & SheetName & vbCrLf & "Last known checkpoint was " & sLocation & vbCrLf & "Last InputStr was " & vbCrLf & sLineFromFWH & vbCrLf & Err.Description & vbCrLf & "at line number " & Err.Erl)
        ToCSV.ErrorEncountered = True
        Exit Sub
        Resume
    End Sub

End Class
