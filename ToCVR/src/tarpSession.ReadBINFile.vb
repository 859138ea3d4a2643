' Loads one data set from a binary results file into a tarpDataSet, starting at a caller-given
' byte offset. A 13-byte header gives the source parameter code, the value width and the counts of
' submodels, constant nodes, varying nodes and timesteps. CheckBINHeader rejects counts the rest
' of the stream cannot hold. ReadDataFromBINFile reads every label and value and, when the
' OptimizeDataStorage preference is non-zero, splits them into sorted constant and varying tables.
' ReadHeaderFromBINFile keeps only names and times, or just reports the data set's byte size. The
' lookup and accessor methods then address those tables through one combined node index in which
' constant nodes come first.
Partial Public Class tarpSession
    Inherits Control

    Partial Public Class tarpDataSetCollection
        Inherits CollectionBase

        Partial Public Class tarpDataSet
            ''' <summary>
            ''' Constant and varying node names in one ascending list. ReadDataFromBINFile builds it
            ''' by merging its two sorted lists, only when OptimizeDataStorage is non-zero;
            ''' ReadHeaderFromBINFile copies NodeList and sorts it whole.
            ''' </summary>
            Public NodeListSorted() As String
            ''' <summary>
            ''' Zero-based copy of NodeList (constants first), made only when OptimizeDataStorage is
            ''' non-zero.
            ''' </summary>
            Public OutputNodeList() As String
            ''' <summary>
            ''' Per-node weights, read only for "Sink" data and otherwise left at 0; zero-based,
            ''' with constant nodes first and varying nodes from offset EndDataCheck.
            ''' </summary>
            Public NodeWeighting() As Single
            ''' <summary>
            ''' Submodel names filled by ReadHeaderFromBINFile. They are one-based so the submodel
            ''' number byte stored with each node indexes them directly; slot 0 is unused.
            ''' </summary>
            Public SubmodelList() As String
            ''' <summary>
            ''' Constant node names, zero-based and sorted by name; a position here is also the
            ''' ConstantData index GetDataPoint uses.
            ''' </summary>
            Public ConstantNodeList() As String
            ''' <summary>
            ''' Set to 0..n-1 in file order and never passed to a sort; GetNodeIndex reads only its
            ''' upper bound, which is the constant count minus one.
            ''' </summary>
            Public ConstantNodeIndexes() As Integer
            ''' <summary>
            ''' One value per constant node, narrowed to Single when the file held doubles; it is
            ''' passed to the sort together with ConstantNodeList.
            ''' </summary>
            Public ConstantData() As Single
            ''' <summary>
            ''' Varying node names sorted with LongThenString after loading, so their positions no
            ''' longer match the rows of VaryingData.
            ''' </summary>
            Public VaryingNodeList() As String
            ''' <summary>
            ''' VaryingData row for each VaryingNodeList entry. It is handed to the sort with the
            ''' names, and GetNodeIndex reads it to turn a sorted position back into a data row.
            ''' </summary>
            Public VaryingNodeIndexes() As Integer
            ''' <summary>
            ''' Values indexed (varying row, timestep), zero-based in both dimensions, always
            ''' Single.
            ''' </summary>
            Public VaryingData(,) As Single
            ''' <summary>
            ''' Cache mapping a combined node index to its name; GetNodeStr fills it and rebuilds it
            ''' when its size stops matching NodeList.
            ''' </summary>
            Public NodeStrIndexes() As String

            ''' <summary>
            ''' Reads the header, labels and all values of one data set starting at byte offset
            ''' Location. It fills NodeList, TimeSteps, NoNodes and NoTimesteps and, if the
            ''' preference allows, the constant and varying tables. With FormOutput True, Status and
            ''' Progress are used without a null check, so both must be supplied. A null file name
            ''' does nothing. Read errors propagate after the reader and file are closed.
            ''' </summary>
            Public Sub ReadDataFromBINFile(ByVal FileName As String, Optional ByVal Location As Integer = 0, Optional ByRef FormOutput As Boolean = False, Optional ByRef Status As StatusBar = Nothing, Optional ByRef Progress As ProgressBar = Nothing)
                If IsNothing(FileName) = True Then Exit Sub

                'Declare Local Variables
                Dim BinFile As System.IO.FileStream
                Dim ly As System.IO.BinaryReader
                Dim Shift As Byte
                Dim BitRepresentation As Byte
                Dim EndStrNo As Byte
                Dim EndDataCheck As Integer, EndNodesNo As Integer
                Dim EndTimeSteps As Short
                ' Label and constant arrays are one-based with slot 0 unused, matching the 1-based
                ' loops; time arrays and the timestep column of SnglData/DblData are zero-based.
                Dim StrNo() As String
                Dim NodeNo() As Byte, LabelNo() As Integer
                Dim Locations() As Byte, LocationIndexes() As Integer
                Dim SnglTime() As Single, DblTime() As Double
                Dim SnglConst() As Single, DblConst() As Double
                Dim SnglData(,) As Single, DblData(,) As Double
                Dim CT As Long, TotalBytes As Long
                Dim ProgressValue As Byte
                Dim IncrementValue As Byte
                Dim i As Integer, j As Integer, Record As Integer
                Dim ConstNo As Integer, VaryNo As Integer, SortNo As Integer

                'Open File for binary read
                BinFile = New System.IO.FileStream(FileName, System.IO.FileMode.Open, System.IO.FileAccess.Read)
                ly = New System.IO.BinaryReader(BinFile)
                Try

                'Move to the start location in the stream
                ly.BaseStream.Position = Location

                'Read header information from file
                Shift = ly.ReadByte()
                ' Codes 0 and 2 mean 4-byte Single values and 1 and 3 mean 8-byte Double. The
                ' split at 2 also selects which per-name byte estimate the progress count uses.
                BitRepresentation = ly.ReadByte()
                EndStrNo = ly.ReadByte()
                ' EndDataCheck counts constant nodes, which have one value stored once. EndNodesNo
                ' counts varying nodes, which have one value per timestep. With the three single
                ' bytes and the Int16, the header totals 13 bytes.
                EndDataCheck = ly.ReadInt32
                EndNodesNo = ly.ReadInt32
                ' The first timestep record holds constant and varying values; each later record
                ' holds varying values only.
                EndTimeSteps = ly.ReadInt16

                'Make sure the header counts fit within the stream
                CheckBINHeader(ly, EndStrNo, EndDataCheck, EndNodesNo, EndTimeSteps)

                'Set array sizes
                ReDim StrNo(EndStrNo)
                ' The header check runs before these ReDims, so counts larger than the stream can
                ' hold are rejected before arrays of that size are allocated.
                ReDim NodeNo(EndDataCheck), LabelNo(EndDataCheck)
                ReDim Locations(EndNodesNo), LocationIndexes(EndNodesNo)

                ' Turns the parameter code into the SourceParameter name. Code 11 and any unlisted
                ' code leave SourceParameter at its previous value. Only "Sink" changes the
                ' layout, adding a 4-byte weight after each node label.
                Select Case Shift
                    Case 0
                        Me.SourceParameter = "T"
                    Case 1
                        Me.SourceParameter = "Q"
                    Case 2
                        Me.SourceParameter = "G"
                    Case 3
                        Me.SourceParameter = "QS"
                    Case 4
                        Me.SourceParameter = "QA"
                    Case 5
                        Me.SourceParameter = "QE"
                    Case 6
                        Me.SourceParameter = "QR"
                    Case 7
                        Me.SourceParameter = "QI"
                    Case 8
                        Me.SourceParameter = "GL"
                    Case 9
                        Me.SourceParameter = "GR"
                    Case 10
                        Me.SourceParameter = "Q"""
                    Case 11
                    Case 12
                        Me.SourceParameter = "C"
                    Case 13
                        Me.SourceParameter = "Q"
                    Case 14
                        Me.SourceParameter = "BL"
                    Case 15
                        'Sink is a special case
                        Me.SourceParameter = "Sink"
                End Select

                'Size the arrays for single or double data
                If BitRepresentation = 0 Or BitRepresentation = 2 Then
                    ' Only the Single or the Double set is allocated; the other stays Nothing, and
                    ' every later read and copy picks its set by BitRepresentation.
                    ReDim SnglTime(EndTimeSteps)
                    ReDim SnglConst(EndDataCheck)
                    ReDim SnglData(EndNodesNo, EndTimeSteps)
                Else
                    ReDim DblTime(EndTimeSteps)
                    ReDim DblConst(EndDataCheck)
                    ReDim DblData(EndNodesNo, EndTimeSteps)
                End If

                'Show Status of loading
                If FormOutput = True Then
                    ' Status and Progress are dereferenced here.
                    Status.Visible = True
                    Status.Panels(0).Text = "Loading Bin File " & Me.SourceParameter & "'s"
                    Progress.Visible = True
                    Progress.Maximum = 100
                    Progress.Minimum = 0
                    Progress.Value = 0
                End If

                'set up increment for progress bar
                IncrementValue = 5

                'Count the total bytes to be read
                TotalBytes = 13 'the 13 accounts for the header bytes
                ' CT counts the bytes consumed so far and starts past the header. TotalBytes is an
                ' estimate used only to scale the progress bar; it never drives a read.
                CT = TotalBytes

                If BitRepresentation < 2 Then
                    TotalBytes = TotalBytes + EndStrNo * 9
                ElseIf BitRepresentation < 4 Then
                    TotalBytes = TotalBytes + EndStrNo * 258
                End If
                TotalBytes = TotalBytes + (EndDataCheck + EndNodesNo) * 5
                ' 4 * (1 + BitRepresentation Mod 2) is the value width: 4 for even codes, 8 for
                ' odd ones. The +1 is the time value that heads the first record, which also
                ' carries every constant and varying value.
                TotalBytes = TotalBytes + (EndDataCheck + EndNodesNo + 1) * (4 * (1 + BitRepresentation Mod 2))
                ' Each later record adds one time plus the varying values. Example:
                ' BitRepresentation 0, EndStrNo 2, three constants, four varying nodes and five
                ' timesteps give 13 + 18 + 35 + 32 + 4 * 20 = 178 bytes.
                For i = 1 To EndTimeSteps - 1
                    TotalBytes = TotalBytes + (EndNodesNo + 1) * (4 * (1 + BitRepresentation Mod 2))
                Next i
                If Shift = 15 Then
                    ' Sink files store a 4-byte Single weight after every node label.
                    TotalBytes = TotalBytes + (EndDataCheck + EndNodesNo) * 4
                End If

                'Read submodel labels from disk
                For i = 1 To EndStrNo
                    ' ReadString reads a length-prefixed string; node labels refer to it by its
                    ' slot number i.
                    StrNo(i) = ly.ReadString
                    'Use different byte counts due to different variable types
                    If BitRepresentation < 2 Then
                        CT = CT + 9
                    ElseIf BitRepresentation < 4 Then
                        CT = CT + 258
                    End If
                    If FormOutput = True Then
                        ' Advances the bar by at most one 5% step per item read, so after a large
                        ' jump it catches up over the following items.
                        If CT * 100 / TotalBytes > ProgressValue + IncrementValue Then
                            ProgressValue = ProgressValue + IncrementValue
                            Progress.Value = ProgressValue
                            Progress.Refresh()
                        End If
                    End If
                Next i

                ' Sized for all nodes, zero-based; it keeps zeros unless the parameter is "Sink".
                ReDim NodeWeighting(EndDataCheck + EndNodesNo - 1)

                'Read constant node labels from disk
                For i = 1 To EndDataCheck
                    ' Each label is a submodel number byte that indexes StrNo, followed by an
                    ' Int32 node number: 5 bytes.
                    NodeNo(i) = ly.ReadByte
                    LabelNo(i) = ly.ReadInt32
                    CT = CT + 5
                    If Me.SourceParameter = "Sink" Then
                        NodeWeighting(i - 1) = ly.ReadSingle
                        CT = CT + 4
                    End If
                    If FormOutput = True Then
                        If CT * 100 / TotalBytes > ProgressValue + IncrementValue Then
                            ProgressValue = ProgressValue + IncrementValue
                            Progress.Value = ProgressValue
                            Progress.Refresh()
                        End If
                    End If
                Next i

                'Read varying node labels from disk
                For i = 1 To EndNodesNo
                    ' Varying labels share the 5-byte layout; their weights go after the
                    ' constants' weights in NodeWeighting.
                    Locations(i) = ly.ReadByte
                    LocationIndexes(i) = ly.ReadInt32
                    CT = CT + 5
                    If Me.SourceParameter = "Sink" Then
                        NodeWeighting(i - 1 + EndDataCheck) = ly.ReadSingle
                        CT = CT + 4
                    End If
                    If FormOutput = True Then
                        If CT * 100 / TotalBytes > ProgressValue + IncrementValue Then
                            ProgressValue = ProgressValue + IncrementValue
                            Progress.Value = ProgressValue
                            Progress.Refresh()
                        End If
                    End If
                Next i

                'Load first timestep data
                If BitRepresentation = 0 Or BitRepresentation = 2 Then
                    ' The first record begins with its time value.
                    SnglTime(0) = ly.ReadSingle
                    CT = CT + 4
                ElseIf BitRepresentation = 1 Or BitRepresentation = 3 Then
                    DblTime(0) = ly.ReadDouble
                    CT = CT + 8
                End If
                ' One pass over the combined index. For i up to EndDataCheck it fills the constant
                ' array at i; for larger i it fills varying row i - EndDataCheck at timestep 0.
                ' Example: with 3 constants, i = 5 fills row 2, column 0.
                For i = 1 To EndDataCheck + EndNodesNo
                    If (BitRepresentation = 0 Or BitRepresentation = 2) And i <= EndDataCheck Then
                        SnglConst(i) = ly.ReadSingle
                        CT = CT + 4
                    ElseIf (BitRepresentation = 1 Or BitRepresentation = 3) And i <= EndDataCheck Then
                        DblConst(i) = ly.ReadDouble
                        CT = CT + 8
                    ElseIf (BitRepresentation = 0 Or BitRepresentation = 2) And i > EndDataCheck Then
                        SnglData(i - EndDataCheck, 0) = ly.ReadSingle
                        CT = CT + 4
                    ElseIf (BitRepresentation = 1 Or BitRepresentation = 3) And i > EndDataCheck Then
                        DblData(i - EndDataCheck, 0) = ly.ReadDouble
                        CT = CT + 8
                    End If
                    If FormOutput = True Then
                        If CT * 100 / TotalBytes > ProgressValue + IncrementValue Then
                            ProgressValue = ProgressValue + IncrementValue
                            Progress.Value = ProgressValue
                            Progress.Refresh()
                        End If
                    End If
                Next i

                'Load the remaining timesteps of varying data
                For Record = 1 To EndTimeSteps - 1
                    ' Record r holds a time and one value per varying node, filling column r;
                    ' constants are not repeated.
                    If BitRepresentation = 0 Or BitRepresentation = 2 Then
                        SnglTime(Record) = ly.ReadSingle
                        CT = CT + 4
                    ElseIf BitRepresentation = 1 Or BitRepresentation = 3 Then
                        DblTime(Record) = ly.ReadDouble
                        CT = CT + 8
                    End If
                    For i = 1 To EndNodesNo
                        If BitRepresentation = 0 Or BitRepresentation = 2 Then
                            SnglData(i, Record) = ly.ReadSingle
                            CT = CT + 4
                        ElseIf BitRepresentation = 1 Or BitRepresentation = 3 Then
                            DblData(i, Record) = ly.ReadDouble
                            CT = CT + 8
                        End If
                        If FormOutput = True Then
                            If CT * 100 / TotalBytes > ProgressValue + IncrementValue Then
                                ProgressValue = ProgressValue + IncrementValue
                                Progress.Value = ProgressValue
                                Progress.Refresh()
                            End If
                        End If
                    Next i
                Next Record

                'Close files
                Finally
                ' Runs even when a read or CheckBINHeader throws, so the file is released before
                ' the exception reaches the caller.
                ly.Close()
                BinFile.Close()
                End Try

                'Build the node list
                ReDim NodeList(EndNodesNo + EndDataCheck - 1)
                ' Builds NodeList zero-based with constants first, each entry "submodel.node".
                ' Example: StrNo(2) = "MAIN  ", NodeNo(1) = 2 and LabelNo(1) = 10 give NodeList(0)
                ' = "MAIN.10".
                For i = 1 To EndNodesNo + EndDataCheck
                    If i <= EndDataCheck Then
                        NodeList(i - 1) = StrNo(NodeNo(i)).Trim & "." & LabelNo(i).ToString
                    Else
                        NodeList(i - 1) = StrNo(Locations(i - EndDataCheck)).Trim & "." & LocationIndexes(i - EndDataCheck).ToString
                    End If
                Next i
                Me.NoNodes = EndNodesNo + EndDataCheck

                ' TimeSteps gets EndTimeSteps + 1 slots and stores the times as strings through
                ' CStr, whose text follows the current culture.
                ReDim TimeSteps(EndTimeSteps)
                NoTimesteps = EndTimeSteps
                For i = 0 To EndTimeSteps
                    If BitRepresentation = 0 Or BitRepresentation = 2 Then
                        TimeSteps(i) = CStr(SnglTime(i))
                    ElseIf BitRepresentation = 1 Or BitRepresentation = 3 Then
                        TimeSteps(i) = CStr(DblTime(i))
                    End If
                Next i

                'Do not build any data structures
                'if the preference disabled this feature
                If tarpSession.tarpPreference.OptimizeDataStorage <> 0 Then
                    ' When the preference is 0, the constant and varying arrays are not reassigned
                    ' here, so GetDataPoint and GetNodeIndex keep reading whatever they held
                    ' before.
                    ReDim ConstantNodeList(EndDataCheck - 1)
                    ReDim ConstantNodeIndexes(EndDataCheck - 1)
                    ReDim ConstantData(EndDataCheck - 1)
                    ReDim VaryingNodeList(EndNodesNo - 1)
                    ReDim VaryingNodeIndexes(EndNodesNo - 1)
                    ReDim VaryingData(EndNodesNo - 1, NoTimesteps - 1)

                    ' Copies from the one-based temporary arrays into zero-based tables with an i
                    ' + 1 offset, narrowing doubles to Single.
                    For i = 0 To EndDataCheck - 1
                        ConstantNodeList(i) = NodeList(i)
                        ConstantNodeIndexes(i) = i
                        If BitRepresentation = 0 Or BitRepresentation = 2 Then
                            ConstantData(i) = SnglConst(i + 1)
                        Else
                            ConstantData(i) = CSng(DblConst(i + 1))
                        End If
                    Next i

                    For i = 0 To EndNodesNo - 1
                        VaryingNodeList(i) = NodeList(i + EndDataCheck)
                        VaryingNodeIndexes(i) = i
                        For j = 0 To NoTimesteps - 1
                            If BitRepresentation = 0 Or BitRepresentation = 2 Then
                                ' Row i is the i-th varying node in file order; the sort below
                                ' reorders the names, not these rows.
                                VaryingData(i, j) = SnglData(i + 1, j)
                            Else
                                VaryingData(i, j) = CSng(DblData(i + 1, j))
                            End If
                        Next j
                    Next i

                    If EndNodesNo > 0 Then
                        ' GetNodeIndex relies on VaryingNodeIndexes, passed with the names, to map
                        ' a sorted position back to a VaryingData row. Both sorts are skipped for
                        ' empty lists, whose upper index would be -1.
                        Common.QuickSort(VaryingNodeList, 0, EndNodesNo - 1, True, Common.CompareOptions.LongThenString, VaryingNodeIndexes, Nothing, Nothing, Nothing, -1, False, "WriteDataToBINFile")
                    End If
                    If EndDataCheck > 0 Then
                        ' ConstantData is passed with the names. GetNodeIndex returns a sorted
                        ' constant position, and GetDataPoint uses that position directly as a
                        ' ConstantData index.
                        Common.QuickSort(ConstantNodeList, 0, EndDataCheck - 1, True, Common.CompareOptions.StringOnly, ConstantData, Nothing, Nothing, Nothing, -1, False, "WriteDataToBINFile")
                    End If

                    'Merge the sorted constant and varying lists
                    VaryNo = 0
                    ConstNo = 0
                    SortNo = 0
                    ReDim NodeListSorted(NodeList.GetUpperBound(0))
                    ' Two-way merge of the sorted constant and varying lists into NodeListSorted.
                    ' Once one list is used up, the rest of the other is copied, and ties go to
                    ' the varying entry. Example: constants c1 < c2 and varying v1 with c1 < v1 <
                    ' c2 give c1, v1, c2.
                    Do
                        ' Stops once both cursors pass their list ends, by which point exactly
                        ' NoNodes entries have been written.
                        If VaryNo > EndNodesNo - 1 And ConstNo > EndDataCheck - 1 Then
                            Exit Do
                        End If
                        If VaryNo > EndNodesNo - 1 Then
                            NodeListSorted(SortNo) = ConstantNodeList(ConstNo)
                            ConstNo = ConstNo + 1
                            SortNo = SortNo + 1
                        ElseIf ConstNo > EndDataCheck - 1 Then
                            NodeListSorted(SortNo) = VaryingNodeList(VaryNo)
                            VaryNo = VaryNo + 1
                            SortNo = SortNo + 1
                        ElseIf Common.CompareValues(ConstantNodeList(ConstNo), VaryingNodeList(VaryNo), "<", Common.CompareOptions.LongThenString) Then
                            NodeListSorted(SortNo) = ConstantNodeList(ConstNo)
                            ConstNo = ConstNo + 1
                            SortNo = SortNo + 1
                        Else
                            NodeListSorted(SortNo) = VaryingNodeList(VaryNo)
                            VaryNo = VaryNo + 1
                            SortNo = SortNo + 1
                        End If
                    Loop

                    ' Every timestep starts selected for output.
                    ReDim OutputTimeStepsBool(NoTimesteps)
                    ReDim OutputTimeSteps(NoTimesteps)
                    For i = 0 To NoTimesteps
                        OutputTimeStepsBool(i) = True
                        OutputTimeSteps(i) = TimeSteps(i)
                    Next i
                    ReDim OutputNodeList(NoNodes - 1)
                    For i = 0 To NoNodes - 1
                        OutputNodeList(i) = NodeList(i)
                    Next i
                End If

                ' Hides the status and progress controls again and resets the bar to 0.
                If FormOutput = True Then
                    Status.Visible = False
                    Status.Panels(0).Text = ""
                    Progress.Visible = False
                    Progress.Maximum = 100
                    Progress.Minimum = 0
                    Progress.Value = 0
                End If
            End Sub

            ''' <summary>
            ''' Closes the reader, then throws InvalidDataException, when a count is negative or the
            ''' bytes left after the header are fewer than the counts need at minimum sizes. Those
            ''' minimums are one byte per submodel name, a 5-byte label plus a 4-byte value per
            ''' node, a 4-byte first time, and 4 bytes per time and varying value in each later
            ''' record. Sink weights and 8-byte widths are not counted, so passing is necessary but
            ''' not sufficient. Example: EndStrNo 2, 3 constants, 4 varying, 5 timesteps need 2 + 63
            ''' + 4 + 80 = 149 bytes.
            ''' </summary>
            Private Shared Sub CheckBINHeader(ByVal ly As System.IO.BinaryReader, ByVal EndStrNo As Byte, ByVal EndDataCheck As Integer, ByVal EndNodesNo As Integer, ByVal EndTimeSteps As Short)
                Dim Required As Long

                If EndDataCheck < 0 Or EndNodesNo < 0 Or EndTimeSteps < 0 Then
                    ly.Close()
                    Throw New System.IO.InvalidDataException("Invalid BIN file header.")
                End If

                'Smallest number of bytes the header counts call for
                Required = CLng(EndStrNo) + (CLng(EndDataCheck) + CLng(EndNodesNo)) * 9 + 4
                ' Long arithmetic keeps these products from overflowing, and Math.Max keeps a zero
                ' timestep count from subtracting bytes.
                Required = Required + CLng(Math.Max(EndTimeSteps - 1, 0)) * (CLng(EndNodesNo) + 1) * 4

                ' Measured from the current position, which is just past the header, so a data set
                ' starting at a non-zero Location is checked correctly.
                If Required > ly.BaseStream.Length - ly.BaseStream.Position Then
                    ly.Close()
                    Throw New System.IO.InvalidDataException("BIN file is shorter than its header describes.")
                End If
            End Sub

            ''' <summary>
            ''' Reads one data set's header, names and times without keeping any values. It returns
            ''' the byte size given by the header formula, or 0 for a null file name. With
            ''' GetSizeOnly it stops after the header and skips validation. Location plus the
            ''' returned size is where the counted bytes end.
            ''' </summary>
            Public Function ReadHeaderFromBINFile(ByVal FileName As String, Optional ByVal Location As Integer = 0, Optional ByVal GetSizeOnly As Boolean = False) As Integer
                If IsNothing(FileName) Then Exit Function

                Dim BinFile As System.IO.FileStream
                Dim ly As System.IO.BinaryReader
                Dim CT As Long
                Dim Shift As Byte
                Dim BitRepresentation As Byte
                Dim EndStrNo As Byte
                Dim EndDataCheck As Integer, EndNodesNo As Integer
                Dim EndTimeSteps As Short
                Dim EndPos As Long
                Dim NodeNo() As Byte, LabelNo() As Integer
                Dim Locations() As Byte, LocationIndexes() As Integer
                Dim Weight As Single
                Dim i As Integer, Record As Integer
                Dim Size As Integer

                'Open File for binary read
                BinFile = New System.IO.FileStream(FileName, System.IO.FileMode.Open, System.IO.FileAccess.Read)
                ly = New System.IO.BinaryReader(BinFile)
                Try
                'Move to the start location in the stream
                ly.BaseStream.Position = Location

                'Read header information from file
                Shift = ly.ReadByte()
                BitRepresentation = ly.ReadByte()
                EndStrNo = ly.ReadByte()
                EndDataCheck = ly.ReadInt32
                EndNodesNo = ly.ReadInt32
                EndTimeSteps = ly.ReadInt16

                ' EndPos is the data set's start offset, which is the current position minus the
                ' 13 header bytes; the stream is moved back there before closing.
                EndPos = ly.BaseStream.Position - 1 - 1 - 4 - 4 - 2

                'Count the total bytes of the data set
                CT = 13
                ' Same formula as TotalBytes in ReadDataFromBINFile; the worked case there also
                ' gives 178 here.
                If BitRepresentation < 2 Then
                    CT = CT + EndStrNo * 9
                ElseIf BitRepresentation < 4 Then
                    CT = CT + EndStrNo * 258
                End If
                CT = CT + (EndDataCheck + EndNodesNo) * 5
                CT = CT + (EndDataCheck + EndNodesNo + 1) * (4 * (1 + BitRepresentation Mod 2))
                For i = 1 To EndTimeSteps - 1
                    CT = CT + (EndNodesNo + 1) * (4 * (1 + BitRepresentation Mod 2))
                Next i
                If Shift = 15 Then
                    CT = CT + (EndDataCheck + EndNodesNo) * 4
                End If

                ' In size-only mode nothing but the header is read, and no member of the data set
                ' changes.
                If GetSizeOnly Then
                    Size = CInt(CT)
                    ly.Close()
                    BinFile.Close()
                Else
                    'Make sure the header counts fit within the stream
                    CheckBINHeader(ly, EndStrNo, EndDataCheck, EndNodesNo, EndTimeSteps)

                    ' Same code-to-name mapping as the full read. Codes 11 and 16, and unlisted
                    ' codes, keep the previous SourceParameter.
                    Select Case Shift
                        Case 0
                            Me.SourceParameter = "T"
                        Case 1
                            Me.SourceParameter = "Q"
                        Case 2
                            Me.SourceParameter = "G"
                        Case 3
                            Me.SourceParameter = "QS"
                        Case 4
                            Me.SourceParameter = "QA"
                        Case 5
                            Me.SourceParameter = "QE"
                        Case 6
                            Me.SourceParameter = "QR"
                        Case 7
                            Me.SourceParameter = "QI"
                        Case 8
                            Me.SourceParameter = "GL"
                        Case 9
                            Me.SourceParameter = "GR"
                        Case 10
                            Me.SourceParameter = "Q"""
                        Case 11
                        Case 12
                            Me.SourceParameter = "C"
                        Case 13
                            Me.SourceParameter = "Q"
                        Case 14
                            Me.SourceParameter = "BL"
                        Case 15
                            Me.SourceParameter = "Sink"
                        Case 16
                    End Select

                    ReDim TimeSteps(EndTimeSteps)
                    ReDim SubmodelList(EndStrNo)
                    ReDim NodeNo(EndDataCheck), LabelNo(EndDataCheck)
                    ReDim Locations(EndNodesNo), LocationIndexes(EndNodesNo)

                    'Read submodel labels
                    For i = 1 To EndStrNo
                        ' Names go into the member SubmodelList, one-based, so the label bytes
                        ' read next can index them.
                        SubmodelList(i) = ly.ReadString
                    Next i

                    Size = CInt(CT)

                    'Read node labels
                    For i = 1 To EndDataCheck
                        NodeNo(i) = ly.ReadByte
                        LabelNo(i) = ly.ReadInt32
                        ' Sink weights are read only to keep the stream aligned; Weight is
                        ' overwritten each time and never stored.
                        If Me.SourceParameter = "Sink" Then Weight = ly.ReadSingle
                    Next i
                    For i = 1 To EndNodesNo
                        Locations(i) = ly.ReadByte
                        LocationIndexes(i) = ly.ReadInt32
                        If Me.SourceParameter = "Sink" Then Weight = ly.ReadSingle
                    Next i

                    'Read the time of each timestep and bypass its nodal data
                    If BitRepresentation = 1 Or BitRepresentation = 3 Then TimeSteps(0) = CStr(ly.ReadDouble) Else TimeSteps(0) = CStr(ly.ReadSingle)
                    ' After the first time, this skips the constant and varying values at the value
                    ' width (4 or 8 bytes) each. Later records skip only the varying values.
                    ly.BaseStream.Position = ly.BaseStream.Position + (EndDataCheck + EndNodesNo) * (4 * (1 + BitRepresentation Mod 2))
                    For Record = 1 To EndTimeSteps - 1
                        If BitRepresentation = 1 Or BitRepresentation = 3 Then TimeSteps(Record) = CStr(ly.ReadDouble) Else TimeSteps(Record) = CStr(ly.ReadSingle)
                        ly.BaseStream.Position = ly.BaseStream.Position + EndNodesNo * (4 * (1 + BitRepresentation Mod 2))
                    Next Record

                    ly.BaseStream.Position = EndPos
                    ly.BaseStream.Close()
                    ly.Close()
                    BinFile.Close()

                    ' NodeList is built as in the full read, with constants first. NodeListSorted
                    ' is then sorted whole with LongThenString instead of being merged from two
                    ' sorted halves.
                    ReDim NodeList(EndNodesNo + EndDataCheck - 1)
                    ReDim NodeListSorted(EndNodesNo + EndDataCheck - 1)
                    For i = 1 To EndNodesNo + EndDataCheck
                        If i <= EndDataCheck Then
                            NodeList(i - 1) = SubmodelList(NodeNo(i)).Trim & "." & LabelNo(i).ToString
                            NodeListSorted(i - 1) = SubmodelList(NodeNo(i)).Trim & "." & LabelNo(i).ToString
                        Else
                            NodeList(i - 1) = SubmodelList(Locations(i - EndDataCheck)).Trim & "." & LocationIndexes(i - EndDataCheck).ToString
                            NodeListSorted(i - 1) = SubmodelList(Locations(i - EndDataCheck)).Trim & "." & LocationIndexes(i - EndDataCheck).ToString
                        End If
                    Next i
                    Common.QuickSort(NodeListSorted, 0, NodeListSorted.GetUpperBound(0), True, Common.CompareOptions.LongThenString, "ReadHeaderFromBINFile")

                    Me.NoNodes = EndNodesNo + EndDataCheck
                    NoTimesteps = EndTimeSteps

                    'Do not build any data structures
                    'if the preference disabled this feature
                    If tarpSession.tarpPreference.OptimizeDataStorage <> 0 Then
                        ' Output selections get the same defaults as after a full load. The
                        ' constant and varying tables are not built here, so GetDataPoint still
                        ' depends on ReadDataFromBINFile.
                        ReDim OutputTimeStepsBool(NoTimesteps)
                        ReDim OutputTimeSteps(NoTimesteps)
                        For i = 0 To NoTimesteps
                            OutputTimeStepsBool(i) = True
                            OutputTimeSteps(i) = TimeSteps(i)
                        Next i
                        ReDim OutputNodeList(NoNodes - 1)
                        For i = 0 To NoNodes - 1
                            OutputNodeList(i) = NodeList(i)
                        Next i
                    End If

                    ' Returns the header-formula byte count, not the position the reads reached.
                    Size = CInt(CT)
                End If
                Finally
                ly.Close()
                BinFile.Close()
                End Try

                Return Size
            End Function

            ''' <summary>
            ''' Takes a combined index with constants first; a constant node ignores TimeStepIndex.
            ''' Example: with 3 constants (upper bound 2), NodeIndex 1 returns ConstantData(1) and
            ''' NodeIndex 5 returns VaryingData(2, TimeStepIndex). With no constants the upper bound
            ''' is -1, so NodeIndex maps straight to a varying row.
            ''' </summary>
            Public Function GetDataPoint(ByVal NodeIndex As Integer, ByVal TimeStepIndex As Integer) As Single
                If NodeIndex > ConstantData.GetUpperBound(0) Then
                    Return VaryingData(NodeIndex - ConstantData.GetUpperBound(0) - 1, TimeStepIndex)
                Else
                    Return ConstantData(NodeIndex)
                End If
            End Function

            ''' <summary>
            ''' Splits the index as GetDataPoint does; writing a constant node changes its value for
            ''' every timestep.
            ''' </summary>
            Public Sub SetDataPoint(ByVal NodeIndex As Integer, ByVal TimeStepIndex As Integer, ByVal Value As Single)
                If NodeIndex > ConstantData.GetUpperBound(0) Then
                    VaryingData(NodeIndex - ConstantData.GetUpperBound(0) - 1, TimeStepIndex) = Value
                Else
                    ConstantData(NodeIndex) = Value
                End If
            End Sub

            ''' <summary>
            ''' Returns the combined index of a node name, or -1 when not found. It searches varying
            ''' names first, then constants. A varying hit at sorted position p gives
            ''' VaryingNodeIndexes(p) plus the constant count. Example: 3 constants and
            ''' VaryingNodeIndexes(p) = 2 give 5, which GetDataPoint reads as varying row 2.
            ''' </summary>
            Public Function GetNodeIndex(ByVal NodeStr As String) As Integer
                Dim Index As Integer = -1

                ' ESABLK data whose parameter starts with "G" compares with
                ' AbsoluteLongThenString, all other data with StringOnly; SourceParameter must be
                ' non-empty for Substring(0, 1).
                If SourceFormat = "ESABLK" And SourceParameter.Substring(0, 1) = "G" Then
                    If VaryingNodeList.GetUpperBound(0) >= 0 Then
                        Index = Common.BinarySearch(NodeStr, VaryingNodeList, Common.CompareOptions.AbsoluteLongThenString, -1, 0)
                        If Index = -1 Then
                            ' A name also matches an entry stored with a leading "-".
                            Index = Common.BinarySearch("-" & NodeStr, VaryingNodeList, Common.CompareOptions.AbsoluteLongThenString, -1, 0)
                            If Index <> -1 Then
                                Index = VaryingNodeIndexes(Index) + ConstantNodeIndexes.GetUpperBound(0) + 1
                                Return Index
                            End If
                        Else
                            Index = VaryingNodeIndexes(Index) + ConstantNodeIndexes.GetUpperBound(0) + 1
                            Return Index
                        End If
                    End If
                    ' Every varying hit has already returned, so Index is -1 here and the
                    ' constants are searched by the same two forms.
                    If ConstantNodeList.GetUpperBound(0) >= 0 Then
                        If Index = -1 Then
                            Index = Common.BinarySearch(NodeStr, ConstantNodeList, Common.CompareOptions.AbsoluteLongThenString, -1, 0)
                        Else
                            Index = VaryingNodeIndexes(Index) + ConstantNodeIndexes.GetUpperBound(0) + 1
                            Return Index
                        End If
                        If Index = -1 Then
                            ' A constant hit returns its position in the sorted ConstantNodeList
                            ' unchanged, which is its ConstantData index.
                            Index = Common.BinarySearch("-" & NodeStr, ConstantNodeList, Common.CompareOptions.AbsoluteLongThenString, -1, 0)
                        End If
                    End If
                Else
                    ' Same search order as above, with StringOnly comparisons.
                    If VaryingNodeList.GetUpperBound(0) >= 0 Then
                        Index = Common.BinarySearch(NodeStr, VaryingNodeList, Common.CompareOptions.StringOnly, -1, 0)
                        If Index = -1 Then
                            Index = Common.BinarySearch("-" & NodeStr, VaryingNodeList, Common.CompareOptions.StringOnly, -1, 0)
                            If Index <> -1 Then
                                Index = VaryingNodeIndexes(Index) + ConstantNodeIndexes.GetUpperBound(0) + 1
                                Return Index
                            End If
                        Else
                            Index = VaryingNodeIndexes(Index) + ConstantNodeIndexes.GetUpperBound(0) + 1
                            Return Index
                        End If
                    End If
                    If ConstantNodeList.GetUpperBound(0) >= 0 Then
                        If Index = -1 Then
                            Index = Common.BinarySearch(NodeStr, ConstantNodeList, Common.CompareOptions.StringOnly, -1, 0)
                        Else
                            Index = VaryingNodeIndexes(Index) + ConstantNodeIndexes.GetUpperBound(0) + 1
                            Return Index
                        End If
                        If Index = -1 Then
                            Index = Common.BinarySearch("-" & NodeStr, ConstantNodeList, Common.CompareOptions.StringOnly, -1, 0)
                        End If
                    End If
                End If

                Return Index
            End Function

            ''' <summary>
            ''' Inverts GetNodeIndex through the NodeStrIndexes cache. The cache is built by looking
            ''' up every NodeList name and storing it at the index returned; names that are not
            ''' found leave their slot Nothing. It is rebuilt only when missing or when its length
            ''' differs from NodeList.
            ''' </summary>
            Public Function GetNodeStr(ByVal NodeIndex As Integer) As String
                Dim i As Integer, Index As Integer

                If Not (Not IsNothing(NodeStrIndexes) AndAlso NodeStrIndexes.GetUpperBound(0) = NodeList.GetUpperBound(0)) Then
                    ReDim NodeStrIndexes(NodeList.GetUpperBound(0))
                    For i = 0 To NodeList.GetUpperBound(0)
                        Index = GetNodeIndex(NodeList(i))
                        If Index <> -1 Then NodeStrIndexes(Index) = NodeList(i)
                    Next i
                End If

                ' NodeIndex must lie within 0 to the NodeList upper bound.
                Return NodeStrIndexes(NodeIndex)
            End Function
        End Class
    End Class
End Class
