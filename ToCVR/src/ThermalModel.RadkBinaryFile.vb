' Writes the model's nodes and conductors into one binary block of a file, reads them back, and
' walks the conductor graph outward from chosen nodes or groups to collect a subnetwork. Before
' writing, the writer builds a sorted table of unique submodel names. Each node and conductor
' record then stores a one-byte index into that table instead of the name.
' ReadRadksHeaderFromBinaryFile uses the same layout to work out the block's byte length, and
' ReadRadksFromBinaryFile rebuilds tmmNodes and tmmConductors from it, so field order and sizes
' must stay identical in all three. Long loops pump messages with DoEvents and stop when
' ToCVR.IsRunning turns False.
Imports System
Imports System.IO
Imports System.IO.BinaryReader
Imports System.IO.BinaryWriter


Partial Public Class ThermalModel

    ''' <summary>
    ''' Writes at Location a 10-byte header, the submodel-name table, one 9-byte record per node and
    ''' one 22-byte record per conductor. The header holds marker byte 17, a name-count byte and
    ''' Int32 node and conductor counts. Conductors are written in order of their I-end key, each
    ''' carrying IndexForNodeJ. The progress bar uses 0-30% for gathering names and 30-100% for
    ''' writing conductors.
    ''' </summary>
    Public Function WriteRadksToBinaryFile(ByVal FileName As String, Optional ByVal Location As Long = 1, Optional ByVal FormOutput As Boolean = False, Optional ByVal Status As StatusBar = Nothing, Optional ByVal Progress As ProgressBar = Nothing) As Long

        Dim ConductorOutputFile As FileStream
        Dim ConductorBinaryOutput As BinaryWriter

        ' Any runtime error jumps to ERROR_HANDLER, which closes what was opened and rethrows the
        ' original exception.
        On Error GoTo ERROR_HANDLER

        Dim ConductorIndexes() As Integer
        Dim ConductorIndexes2() As Integer
        Dim i As Integer

        Dim RecordLength As Short
        Dim SubmodelI() As String
        Dim SubCounter As Integer

        Dim Percent As Byte
        Dim ProgressBarStep As Byte

        Dim RadkI() As String
        Dim RadkJ() As String

        Dim SearchResult As Integer
        Dim TempString As String

        ' This local SubmodelI is the name table, not a conductor field; it must stay sorted
        ' because BinarySearch is used on it.
        ReDim SubmodelI(0)
        SubmodelI(0) = ""

        Percent = 0
        ProgressBarStep = 5

        If IsNothing(Progress) = False Then Progress.Visible = True

        ' Cancellation here happens before the file is opened, so CleanUp finds writer and stream
        ' still Nothing and only hides the bar.
        If ToCVR.IsRunning = False Then GoTo CleanUp


        For i = 0 To tmmConductors.Count - 1

            ' On the first pass the empty placeholder is overwritten by the first node's submodel,
            ' so the table does not start with a blank entry.
            If i = 0 Then SubmodelI(0) = tmmNodes(i).Submodel

            ' The result is the sorted, unique names from both conductor ends.
            AddSubmodelName(SubmodelI, tmmConductors(i).SubmodelI)
            AddSubmodelName(SubmodelI, tmmConductors(i).SubmodelJ)

            If FormOutput = True Then
                ' The division is floating-point; with 201 conductors and a 5 step, i*100/200
                ' first exceeds 5 at i = 11, so the bar moves about every 10 conductors and shows
                ' 30% of Percent.
                If (i * 100 / (tmmConductors.Count - 1) > (Percent + ProgressBarStep)) Then

                    Percent += ProgressBarStep

                    If IsNothing(Progress) = False Then Progress.Value = CInt(Percent * 0.3) : Progress.Refresh()
                    If IsNothing(Status) = False Then Status.Panels(0).Text = "Storing Conductor definitions in binary file.." : Status.Panels(2).Text = (Percent * 0.3).ToString & "%" : Status.Refresh()

                    System.Windows.Forms.Application.DoEvents()

                    If ToCVR.IsRunning = False Then
                        If IsNothing(ToCVR.LogStream) = False Then ToCVR.LogStream.WriteLine("User Cancelled operation")
                        GoTo CleanUp
                    End If
                End If
            End If
        Next '

        ' Node submodels are added as well, so a submodel that owns nodes but no conductor ends
        ' still gets an index.
        For i = 0 To tmmNodes.Count - 1
            AddSubmodelName(SubmodelI, tmmNodes(i).Submodel)
        Next

        ReDim RadkI(tmmConductors.Count - 1)
        ReDim RadkJ(tmmConductors.Count - 1)
        ReDim ConductorIndexes(tmmConductors.Count - 1)

        ReDim ConductorIndexes2(tmmConductors.Count - 1)

        For i = 0 To tmmConductors.Count - 1
            ' The key is the submodel name followed by the node number, e.g. "WALL" and 12 give
            ' "WALL12". ConductorIndexes starts as the identity, so after sorting it maps sorted
            ' position to original conductor index.
            RadkI(i) = tmmConductors(i).SubmodelI & CStr(tmmConductors(i).NodeI)
            ConductorIndexes(i) = i

        Next

        ' ConductorIndexes is passed to be reordered along with RadkI, so afterwards
        ' ConductorIndexes(k) is the original index of the k-th smallest I-end key; this fixes the
        ' order in which conductor records are written.
        QuickSort(RadkI, 0, tmmConductors.Count - 1, True, CompareOptions.LongThenString, ConductorIndexes)

        For i = 0 To tmmConductors.Count - 1
            ' J-end keys are built in I-sorted order, and ConductorIndexes2 starts as that same
            ' permutation, so after the second sort it holds original indices in J-key order.
            RadkJ(i) = tmmConductors(ConductorIndexes(i)).SubmodelJ & CStr(tmmConductors(ConductorIndexes(i)).NodeJ)
            ConductorIndexes2(i) = ConductorIndexes(i)
        Next

        QuickSort(RadkJ, 0, tmmConductors.Count - 1, True, CompareOptions.LongThenString, ConductorIndexes2)

        For i = 0 To tmmConductors.Count - 1
            ' Conductor i in collection order receives the original index found at position i of
            ' the J-sorted order; ReadRadksFromBinaryFile reads this value back unchanged.
            tmmConductors(i).IndexForNodeJ = ConductorIndexes2(i)
        Next

        ' OpenOrCreate does not truncate, so bytes before Location and beyond the end of the new
        ' block are kept from an existing file.
        ConductorOutputFile = New System.IO.FileStream(FileName, IO.FileMode.OpenOrCreate)
        ConductorBinaryOutput = New System.IO.BinaryWriter(ConductorOutputFile)

        RecordLength = 8

        SubCounter = 0
        ' Every name is stored as exactly 256 characters; BinaryWriter prefixes a string with its
        ' 7-bit-encoded length, which is 2 bytes for 256, giving the 258 bytes per name that the
        ' header reader assumes for single-byte characters.
        RecordLength = 256

        ConductorOutputFile.Position = Location

        ' ReadRadksHeaderFromBinaryFile computes a size only when it finds this marker.
        ConductorBinaryOutput.Write(CByte(17))

        ' CByte overflows above 255, so the table can hold at most 255 names; the overflow goes to
        ' ERROR_HANDLER and is rethrown.
        ConductorBinaryOutput.Write(CByte(SubmodelI.GetUpperBound(0) + 1))
        ConductorBinaryOutput.Write(tmmNodes.Count)
        ConductorBinaryOutput.Write(tmmConductors.Count)

        If ToCVR.IsRunning = False Then GoTo CleanUp

        For i = 0 To SubmodelI.GetUpperBound(0)
            TempString = SubmodelI(i)
            If IsNothing(TempString) = False Then
                ' Short names are right-padded, e.g. "WALL" gets 252 spaces; longer names are cut
                ' to 256. The reader trims the padding off.
                If TempString.Length <= RecordLength Then
                    TempString = TempString & Space(RecordLength - TempString.Length)
                Else
                    TempString = TempString.Substring(0, RecordLength)
                End If
                ConductorBinaryOutput.Write(TempString)
            End If
        Next

        Percent = 0
        ProgressBarStep = 5
        If ToCVR.IsRunning = False Then GoTo CleanUp
        For i = 0 To tmmNodes.Count - 1
            ' Each 9-byte node record is the name's position in the sorted table, the Int32 node
            ' number and the capacitance narrowed to Single.
            ConductorBinaryOutput.Write(CByte(BinarySearch(tmmNodes(i).Submodel, SubmodelI)))
            ConductorBinaryOutput.Write(tmmNodes(i).NodeNo)
            ConductorBinaryOutput.Write(CSng(tmmNodes(i).CapValue))
        Next

        For i = 0 To tmmConductors.Count - 1

            ' Records follow the I-sorted order, so the k-th record is conductor
            ' ConductorIndexes(k).
            SearchResult = ConductorIndexes(i)

            ConductorBinaryOutput.Write(tmmConductors(SearchResult).CondNo)
            ConductorBinaryOutput.Write(CByte(BinarySearch(tmmConductors(SearchResult).SubmodelI, SubmodelI)))
            ConductorBinaryOutput.Write(tmmConductors(SearchResult).NodeI)

            ConductorBinaryOutput.Write(CByte(BinarySearch(tmmConductors(SearchResult).SubmodelJ, SubmodelI)))
            ConductorBinaryOutput.Write(tmmConductors(SearchResult).NodeJ)

            ConductorBinaryOutput.Write(CSng(tmmConductors(SearchResult).CondValue))
            ConductorBinaryOutput.Write(tmmConductors(SearchResult).IndexForNodeJ)


            If FormOutput = True Then
                If (i * 100 / (tmmConductors.Count - 1) > (Percent + ProgressBarStep)) Then

                    Percent += ProgressBarStep


                    ' This phase maps 0-100 onto 30-100, e.g. Percent 50 shows 65%.
                    If IsNothing(Progress) = False Then Progress.Value = CInt(30.0 + Percent * 0.7) : Progress.Refresh()
                    If IsNothing(Status) = False Then Status.Panels(0).Text = "Storing Radk definitions in binary file.." : Status.Panels(2).Text = (30.0 + Percent * 0.7).ToString & "%" : Status.Refresh()

                    System.Windows.Forms.Application.DoEvents()

                    If ToCVR.IsRunning = False Then
                        If IsNothing(ToCVR.LogStream) = False Then ToCVR.LogStream.WriteLine("User Cancelled operation")
                        ' Leaving the loop here leaves a partly written block; CleanUp still
                        ' closes the file.
                        Exit For
                    End If
                End If
            End If

        Next '

CleanUp:

        ' The writer is closed before the stream so its buffered bytes reach the file first.
        If IsNothing(ConductorBinaryOutput) = False Then ConductorBinaryOutput.Close()
        If IsNothing(ConductorOutputFile) = False Then ConductorOutputFile.Close()
        If IsNothing(Progress) = False Then Progress.Visible = False

        Exit Function

ERROR_HANDLER:

        ' The exception is taken before cleanup so it can be rethrown unchanged.
        Dim WriteError As Exception = Err.GetException()
        If IsNothing(ConductorBinaryOutput) = False Then ConductorBinaryOutput.Close()
        If IsNothing(ConductorOutputFile) = False Then ConductorOutputFile.Close()
        If IsNothing(Progress) = False Then Progress.Visible = False
        Throw WriteError


    End Function

    ''' <summary>
    ''' Adds Name to the sorted list Names unless it is there already, and keeps the list sorted
    ''' for BinarySearch. With two entries a direct swap replaces QuickSort.
    ''' </summary>
    Private Shared Sub AddSubmodelName(ByRef Names() As String, ByVal Name As String)
        Dim TempString As String
        ' Appending and then sorting restores order after each insert. The two-entry case compares
        ' with CompareValues and LongThenString, while larger tables use QuickSort with its
        ' default options.
        If BinarySearch(Name, Names) = -1 Then
            ReDim Preserve Names(Names.GetUpperBound(0) + 1)
            Names(Names.GetUpperBound(0)) = Name
            If UBound(Names) = 1 Then
                If CompareValues(Names(0), Names(1), ">", CompareOptions.LongThenString) Then
                    'quickswap
                    TempString = Names(0)
                    Names(0) = Names(1)
                    Names(1) = TempString
                End If
            Else
                QuickSort(Names, 0, Names.GetUpperBound(0))
            End If
        End If
    End Sub

    ''' <summary>
    ''' Reads only the 10-byte header at Location and returns the byte length of the block the
    ''' writer produced, not counting Location itself. It returns 0 when the marker is not 17.
    ''' Finally closes the file even if a read fails.
    ''' </summary>
    Public Function ReadRadksHeaderFromBinaryFile(ByVal FileName As String, Optional ByVal Location As Long = 1, Optional ByVal FormOutput As Boolean = False, Optional ByVal Status As StatusBar = Nothing, Optional ByVal Progress As ProgressBar = Nothing) As Long

        Dim ConductorInputFile As New FileStream(FileName, IO.FileMode.Open, FileAccess.Read)
        Dim ConductorBinaryInput As New BinaryReader(ConductorInputFile)
        Dim ConductorSize As Long

        Dim RecordLength As Short

        Dim OutputRadkHeadByte As Byte
        Dim OutputSubmodelCount As Byte

        Dim OutputNodeCount As Integer
        Dim OutputRadkCount As Integer

        RecordLength = 8


        'need to skip the ascii text at the file header
        RecordLength = 256

        Try
            ConductorInputFile.Position = Location

            OutputRadkHeadByte = ConductorBinaryInput.ReadByte()
            OutputSubmodelCount = ConductorBinaryInput.ReadByte()

            OutputNodeCount = ConductorBinaryInput.ReadInt32()
            OutputRadkCount = ConductorBinaryInput.ReadInt32()
        Finally
            ConductorBinaryInput.Close()
            ConductorInputFile.Close()
        End Try

        RecordLength = 256

        'calculate filesize
        If OutputRadkHeadByte = 17 Then
            ' 10 header bytes, then 258 per name, 9 per node and 22 per conductor; 2 names, 100
            ' nodes and 300 conductors give 10 + 516 + 900 + 6600 = 8026.
            ConductorSize = CLng(10 + (RecordLength + CInt(IIf(RecordLength = 256, 2, 1))) * OutputSubmodelCount + OutputNodeCount * 9 + OutputRadkCount * 22)
        End If

        ReadRadksHeaderFromBinaryFile = ConductorSize

    End Function

    ''' <summary>
    ''' Replaces tmmNodes and tmmConductors with a block written by WriteRadksToBinaryFile, reading
    ''' fields in the same order and sizes. The marker byte is read but not checked. Conductors come
    ''' back in file order, sorted by I-end key, and are keyed "1", "2" and so on.
    ''' </summary>
    Function ReadRadksFromBinaryFile(ByVal FileName As String, Optional ByVal Location As Long = 1, Optional ByVal FormOutput As Boolean = False, Optional ByVal Status As StatusBar = Nothing, Optional ByVal Progress As ProgressBar = Nothing) As Long

        Dim ConductorInputFile As FileStream
        Dim ConductorBinaryInput As BinaryReader
        Dim OutputRadkIndex As Integer

        Dim OutputRadkNo As Integer
        Dim OutputNodeI As Integer
        Dim OutputNodeJ As Integer
        Dim OutputCapValue As Single
        Dim OutputRadkValue As Single

        Dim RecordLength As Short

        Dim OutputRadkHeadByte As Byte
        Dim OutputSubmodelCount As Byte

        Dim OutputNodeCount As Integer
        Dim OutputRadkCount As Integer

        Dim SubmodelI As Integer

        Dim Submodel() As String
        Dim i As Integer                    ' counters
        Dim Percent As Byte
        Dim ProgressBarStep As Byte

        ' Both collections are emptied before anything is read, so a cancel or read error leaves
        ' them empty or partly filled.
        tmmConductors.Clear()
        tmmNodes.Clear()

        ReDim Submodel(0)
        Submodel(0) = ""

        Percent = 0
        ProgressBarStep = 5

        If IsNothing(Progress) = False Then Progress.Visible = True
        If ToCVR.IsRunning = False Then GoTo CleanUp

        On Error GoTo ERROR_HANDLER

        ConductorInputFile = New FileStream(FileName, IO.FileMode.Open, FileAccess.Read)
        ConductorBinaryInput = New BinaryReader(ConductorInputFile)

        'need to skip the ascii text at the file header
        RecordLength = 8
        RecordLength = 256

        ConductorInputFile.Position = Location

        OutputRadkHeadByte = ConductorBinaryInput.ReadByte()
        OutputSubmodelCount = ConductorBinaryInput.ReadByte()

        OutputNodeCount = ConductorBinaryInput.ReadInt32()
        OutputRadkCount = ConductorBinaryInput.ReadInt32()

        RecordLength = 256

        If ToCVR.IsRunning = False Then GoTo CleanUp

        'redim submodels
        ReDim Submodel(OutputSubmodelCount - 1)


        For i = 1 To OutputSubmodelCount
            Submodel(i - 1) = ConductorBinaryInput.ReadString

            If Submodel(i - 1).Length <= RecordLength Then
                Submodel(i - 1) = Submodel(i - 1) & Space(RecordLength - Submodel(i - 1).Length)
            Else
                'substring can excedeed record length
                Submodel(i - 1) = Submodel(i - 1).Substring(0, RecordLength)
            End If

            ' Padding to 256 and then trimming removes the writer's padding and any leading or
            ' trailing spaces, so "WALL" plus 252 spaces reads back as "WALL".
            Submodel(i - 1) = Submodel(i - 1).Trim

        Next


        Percent = 0
        ProgressBarStep = 5

        If ToCVR.IsRunning = False Then GoTo CleanUp

        'decompile node sch
        For i = 1 To OutputNodeCount
            SubmodelI = ConductorBinaryInput.ReadByte()
            OutputNodeI = ConductorBinaryInput.ReadInt32()
            OutputCapValue = ConductorBinaryInput.ReadSingle()

            ' The index byte selects from the table just read; the node key is name plus number,
            ' the same form the writer sorts on.
            tmmNodes.Add(Submodel(SubmodelI) & OutputNodeI.ToString)
            tmmNodes(tmmNodes.Count - 1).Submodel = Submodel(SubmodelI)
            tmmNodes(tmmNodes.Count - 1).NodeNo = OutputNodeI
            tmmNodes(tmmNodes.Count - 1).CapValue = OutputCapValue

        Next

        For i = 1 To OutputRadkCount

            tmmConductors.Add(i.ToString)
            OutputRadkNo = ConductorBinaryInput.ReadInt32()
            tmmConductors(tmmConductors.Count - 1).CondNo = OutputRadkNo
            'build the RADK Name
            'Find it's Submodel Name
            SubmodelI = ConductorBinaryInput.ReadByte()

            OutputNodeI = ConductorBinaryInput.ReadInt32()

            tmmConductors(tmmConductors.Count - 1).SubmodelI = Submodel(SubmodelI)
            ' Removing "-" from the number's text stores its absolute value, e.g. -45 becomes 45.
            tmmConductors(tmmConductors.Count - 1).NodeI = CInt(OutputNodeI.ToString.Replace("-", ""))

            'do the same for J
            'Find it's Submodel Name
            SubmodelI = ConductorBinaryInput.ReadByte()
            OutputNodeJ = ConductorBinaryInput.ReadInt32()

            tmmConductors(tmmConductors.Count - 1).SubmodelJ = Submodel(SubmodelI)
            tmmConductors(tmmConductors.Count - 1).NodeJ = CInt(OutputNodeJ.ToString.Replace("-", ""))

            OutputRadkValue = ConductorBinaryInput.ReadSingle
            tmmConductors(tmmConductors.Count - 1).CondValue = OutputRadkValue

            'read index for node J
            OutputRadkIndex = ConductorBinaryInput.ReadInt32()
            tmmConductors(tmmConductors.Count - 1).IndexForNodeJ = OutputRadkIndex

            If FormOutput = True Then
                ' Divides by the full count, so with 400 conductors the bar first moves at record
                ' 21 and then about every 20.
                If (i * 100 / OutputRadkCount > (Percent + ProgressBarStep)) Then

                    Percent += ProgressBarStep

                    If IsNothing(Progress) = False Then Progress.Value = CInt(Percent) : Progress.Refresh()
                    If IsNothing(Status) = False Then Status.Panels(0).Text = "Reading Radk definitions from binary file.." : Status.Panels(2).Text = (Percent).ToString & "%" : Status.Refresh()

                    System.Windows.Forms.Application.DoEvents()

                    If ToCVR.IsRunning = False Then
                        If IsNothing(ToCVR.LogStream) = False Then ToCVR.LogStream.WriteLine("User Cancelled operation")
                        ' Cancelling here keeps the conductors read so far.
                        GoTo CleanUp

                    End If
                End If
            End If

        Next


CleanUp:
        If IsNothing(ConductorBinaryInput) = False Then ConductorBinaryInput.Close()
        If IsNothing(ConductorInputFile) = False Then ConductorInputFile.Close()
        Exit Function

ERROR_HANDLER:
        ' The exception is taken before closing the files so it can be rethrown unchanged.
        Dim ReadError As Exception = Err.GetException()
        If IsNothing(ConductorBinaryInput) = False Then ConductorBinaryInput.Close()
        If IsNothing(ConductorInputFile) = False Then ConductorInputFile.Close()
        Throw ReadError
    End Function

    ''' <summary>
    ''' Collects the nodes and conductors around NodeSubNetwork, reading entries from index 1. A
    ''' matching group contributes its NodesInGroup; any other entry is taken as a node name. Each
    ''' of SubNetworkLevels rounds adds the conductors touching the current node set and their
    ''' far-end nodes. Far ends listed in BoundaryNodes join the output only after the last round,
    ''' so the search never spreads past them. Errors show a message box and are not rethrown.
    ''' </summary>
    Public Sub FindSubNetwork(ByVal NodeSubNetwork() As String, ByVal SubNetworkLevels As Byte, ByVal BoundaryNodes() As String, ByRef NodesToOutput() As String, ByRef CondsToOutput() As String, ByVal LocalGroups As tarpSession.tarpGroupCollection, Optional ByRef FormOutput As Boolean = False, Optional ByRef Status As StatusBar = Nothing, Optional ByRef Progress As ProgressBar = Nothing)

        Dim ProcessedNodes() As String

        Dim NodeSearchChildren() As String
        Dim NodeSearchChildrenCounter As Integer

        Dim CondSearchChildrenCounter As Integer
        Dim RadksToOutput As Integer


        Dim i As Integer
        Dim i2 As Integer
        Dim ii As Integer
        Dim ProcessNodeArray As Integer


        Dim NodeString As String
        Dim NodeString2 As String
        Dim NodeArray As Integer
        Dim NodeArray2 As Integer

        Dim tempCondArray As Integer

        Dim ProcessNode As String
        Dim ProcessNode2 As String
        Dim LastProcess As Integer

        Dim ProcessNodes() As String
        Dim TempString As String

        Dim RelevantNode As Boolean

        Dim PercentBarStep As Integer

        'now find sub network nodes
        'always match group names first

        ReDim NodeSearchChildren(0)

        PercentBarStep = 5

        On Error GoTo ERROR_HANDLER

        ReDim ProcessedNodes(0)
        ' ProcessNodes is filled from index 1; ProcessNodeArray is always the next free slot, and
        ' the array grows by about 100 when full.
        ReDim ProcessNodes(100)
        ProcessNodeArray = 1

        For i = 1 To NodeSubNetwork.GetUpperBound(0)
            '1st iteration
            ProcessNode = NodeSubNetwork(i)
            RelevantNode = False
            For ii = 0 To LocalGroups.Count - 1
                ' A name matches the group name or any whole colon-separated segment of
                ' FullGroupName, e.g. "B" matches "A:B:C", "A:B" and "B:C".
                If ProcessNode = LocalGroups(ii).GroupName Or LocalGroups(ii).FullGroupName.IndexOf(":" & ProcessNode & ":") <> -1 Or LocalGroups(ii).FullGroupName Like "*:" & ProcessNode Or LocalGroups(ii).FullGroupName Like ProcessNode & ":*" Then
                    RelevantNode = True
                    For i2 = 1 To LocalGroups(ii).NodesInGroup.GetUpperBound(0)
                        ProcessNode2 = LocalGroups(ii).NodesInGroup(i2)
                        ' The scan reaches ProcessNodeArray + 1 only when no filled slot matched,
                        ' which is the test for appending.
                        For LastProcess = 1 To ProcessNodeArray
                            If ProcessNode2 = ProcessNodes(LastProcess) Then Exit For
                        Next
                        If LastProcess = ProcessNodeArray + 1 Then
                            ProcessNodes(ProcessNodeArray) = ProcessNode2
                            ProcessNodeArray = ProcessNodeArray + 1
                            If ProcessNodeArray > ProcessNodes.GetUpperBound(0) Then ReDim Preserve ProcessNodes(ProcessNodeArray + 100)
                        End If
                    Next
                End If
            Next
            ' A name that matches no group is used directly as a node name.
            If RelevantNode = False Then
                For LastProcess = 1 To ProcessNodeArray
                    If ProcessNode = ProcessNodes(LastProcess) Then Exit For
                Next
                If LastProcess = ProcessNodeArray + 1 Then
                    ProcessNodes(ProcessNodeArray) = ProcessNode
                    ProcessNodeArray = ProcessNodeArray + 1
                    If ProcessNodeArray > ProcessNodes.GetUpperBound(0) Then ReDim Preserve ProcessNodes(ProcessNodeArray + 100)
                End If
            End If
        Next

        ' Trims to the filled slots; an upper bound above 0 means at least one node was collected.
        ReDim Preserve ProcessNodes(ProcessNodeArray - 1)

        If ProcessNodes.GetUpperBound(0) > 0 Then

            ReDim NodesToOutput(ProcessNodes.GetUpperBound(0))
            For i = 0 To ProcessNodes.GetUpperBound(0)
                NodesToOutput(i) = ProcessNodes(i)
            Next

            QuickSort(NodesToOutput, 0, NodesToOutput.GetUpperBound(0))

            For i = 1 To SubNetworkLevels

                ReDim ProcessedNodes(0)
                ' CondsToOutput is rebuilt each round; because the node set only grows, the last
                ' round's list covers every conductor found in earlier rounds.
                ReDim CondsToOutput((NodeSubNetwork.GetUpperBound(0) - 1) * 10)
                CondSearchChildrenCounter = 0
                NodeSearchChildrenCounter = 0
                If FormOutput = True Then
                    ' With FormOutput True, both Status and Progress must be supplied.
                    Status.Panels(0).Text = "Finding subnetwork at level " & i
                    Status.Panels(2).Text = "0%"
                    Progress.Value = 0
                End If

                For ii = 0 To tmmConductors.Count - 1
                    'get string to search groups/nodes
                    If tmmConductors(ii).SubmodelI.Trim = "" Then
                        ' Keys use the absolute node number with the submodel prefix, matching
                        ' NodesToOutput entries, e.g. "WALL" and -12 give "WALL12" and a blank
                        ' submodel gives "12".
                        NodeString = Math.Abs(tmmConductors(ii).NodeI).ToString '
                    Else
                        NodeString = tmmConductors(ii).SubmodelI & Math.Abs(tmmConductors(ii).NodeI)
                    End If
                    If tmmConductors(ii).SubmodelJ.Trim = "" Then
                        NodeString2 = Math.Abs(tmmConductors(ii).NodeJ).ToString '
                    Else
                        NodeString2 = tmmConductors(ii).SubmodelJ & Math.Abs(tmmConductors(ii).NodeJ)
                    End If
                    If tmmConductors(ii).Submodel.Trim = "" Then
                        TempString = (Math.Abs(tmmConductors(ii).CondNo)).ToString
                    Else
                        TempString = tmmConductors(ii).Submodel & Math.Abs(tmmConductors(ii).CondNo)
                    End If
                    NodeArray = BinarySearch(NodeString, NodesToOutput)
                    NodeArray2 = BinarySearch(NodeString2, NodesToOutput)
                    tempCondArray = BinarySearch(TempString, CondsToOutput)
                    ' Conductors with neither end in the node set are skipped, including the
                    ' progress update.
                    If NodeArray = -1 And NodeArray2 = -1 Then
                        GoTo Not_Relevant_Conductor
                    End If
                    If tempCondArray <> -1 Then
                        GoTo Not_Relevant_Conductor
                    Else
                        'add conductor, check other node
                        CondSearchChildrenCounter = CondSearchChildrenCounter + 1
                        If CondSearchChildrenCounter > CondsToOutput.GetUpperBound(0) Then ReDim Preserve CondsToOutput(CondSearchChildrenCounter + 999)
                        CondsToOutput(CondSearchChildrenCounter) = TempString
                    End If

                    ' With both ends already in the set there is no new node to reach.
                    If NodeArray <> -1 And NodeArray2 <> -1 Then
                        GoTo Skip_Node_Search
                    End If

                    'maybe Node_Reached was found, but not a new sub netwrok node
                    If NodeArray <> -1 Then
                        'namode chk
                        If BinarySearch(NodeString2, ProcessedNodes) = -1 Then
                            ' The J end is new for this round; the scan ends at UpperBound + 1
                            ' only when it is not a boundary node.
                            For i2 = 0 To BoundaryNodes.GetUpperBound(0)
                                If NodeString2 = BoundaryNodes(i2) Then Exit For
                            Next
                            If i2 = BoundaryNodes.GetUpperBound(0) + 1 Then
                                ' Non-boundary nodes are queued for this round, and ProcessedNodes
                                ' is kept sorted from index 1 so BinarySearch can find them.
                                NodeSearchChildrenCounter = NodeSearchChildrenCounter + 1
                                If NodeSearchChildrenCounter > ProcessedNodes.GetUpperBound(0) Then ReDim Preserve ProcessedNodes(NodeSearchChildrenCounter)
                                ProcessedNodes(NodeSearchChildrenCounter) = NodeString2
                                QuickSort(ProcessedNodes, 1, NodeSearchChildrenCounter)
                            Else
                                ' Boundary nodes are gathered once in NodeSearchChildren across
                                ' all rounds and merged only at the end, so conductors beyond them
                                ' are never followed.
                                For i2 = 1 To NodeSearchChildren.GetUpperBound(0)
                                    If NodeSearchChildren(i2) = NodeString2 Then Exit For
                                Next
                                If i2 = NodeSearchChildren.GetUpperBound(0) + 1 Then
                                    ReDim Preserve NodeSearchChildren(NodeSearchChildren.GetUpperBound(0) + 1)
                                    NodeSearchChildren(NodeSearchChildren.GetUpperBound(0)) = NodeString2
                                End If
                            End If
                        End If
                    Else
                        If NodeArray2 <> -1 Then
                            'namode chk
                            If BinarySearch(NodeString, ProcessedNodes) = -1 Then
                                For i2 = 0 To BoundaryNodes.GetUpperBound(0)
                                    If NodeString = BoundaryNodes(i2) Then Exit For
                                Next
                                If i2 = BoundaryNodes.GetUpperBound(0) + 1 Then
                                    NodeSearchChildrenCounter = NodeSearchChildrenCounter + 1
                                    If NodeSearchChildrenCounter > ProcessedNodes.GetUpperBound(0) Then ReDim Preserve ProcessedNodes(NodeSearchChildrenCounter)
                                    ProcessedNodes(NodeSearchChildrenCounter) = NodeString
                                    QuickSort(ProcessedNodes, 1, NodeSearchChildrenCounter)
                                Else
                                    For i2 = 1 To NodeSearchChildren.GetUpperBound(0)
                                        If NodeSearchChildren(i2) = NodeString Then Exit For
                                    Next
                                    If i2 = NodeSearchChildren.GetUpperBound(0) + 1 Then
                                        ReDim Preserve NodeSearchChildren(NodeSearchChildren.GetUpperBound(0) + 1)
                                        NodeSearchChildren(NodeSearchChildren.GetUpperBound(0)) = NodeString
                                    End If
                                End If
                            End If
                        End If
                    End If

Skip_Node_Search:

                    If FormOutput = True Then
                        ' The bar moves only when the loop is more than 5 points ahead of its
                        ' current value.
                        If (Int(ii * 100 / (tmmConductors.Count - 1)) > (Int(Progress.Value) + PercentBarStep)) Then
                            Progress.Value = CInt(ii * 100 / (tmmConductors.Count - 1))
                            Status.Panels(2).Text = Format(CInt(ii * 100 / (tmmConductors.Count - 1)), "") + "%"
                        End If
                    End If
Not_Relevant_Conductor:

                Next

                ReDim Preserve CondsToOutput(CondSearchChildrenCounter)

                ' New nodes are appended after the old upper bound and the list is re-sorted so
                ' the next round's BinarySearch works. With 2 levels, start node A and conductors
                ' A-B, B-C and C-D, round 1 adds A-B and B, and round 2 adds B-C and C; C-D and D
                ' are left out.
                RadksToOutput = NodesToOutput.GetUpperBound(0)
                ReDim Preserve NodesToOutput(NodeSearchChildrenCounter + NodesToOutput.GetUpperBound(0))
                For ii = 1 To NodeSearchChildrenCounter
                    NodesToOutput(RadksToOutput + ii) = ProcessedNodes(ii)
                Next
                ReDim ProcessedNodes(0)

                QuickSort(NodesToOutput, 0, NodesToOutput.GetUpperBound(0))

            Next

            RadksToOutput = NodesToOutput.GetUpperBound(0)
            ' Boundary nodes reached in any round are added now, after all expansion.
            ReDim Preserve NodesToOutput(RadksToOutput + NodeSearchChildren.GetUpperBound(0))
            For i = 1 To NodeSearchChildren.GetUpperBound(0)
                NodesToOutput(RadksToOutput + i) = NodeSearchChildren(i)
            Next

            QuickSort(NodesToOutput, 0, NodesToOutput.GetUpperBound(0))
            QuickSort(CondsToOutput, 0, CondsToOutput.GetUpperBound(0))
        Else
            ' With no starting nodes, both outputs become single-slot arrays.
            ReDim NodesToOutput(0)
            ReDim CondsToOutput(0)
        End If


        Exit Sub

ERROR_HANDLER:

        ' The error is only reported; the ByRef outputs keep whatever partial state they had
        ' reached.
        MsgBox("Error encountered in ThermalModel.FindSubNetwork")

    End Sub



End Class
