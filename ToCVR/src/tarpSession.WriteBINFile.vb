Imports System.IO
Partial Public Class tarpSession   'Session Class
    Inherits System.Windows.Forms.Control
    Partial Public Class tarpDataSetCollection        'Collection of DataSets
        Inherits System.Collections.CollectionBase
        Partial Public Class tarpDataSet
            ''' <summary>
            ''' Writes one data set: a header, the submodel names and the node list, then each
            ''' selected timestep's time followed by its values. With Append, the set goes after any
            ''' data already in the file.
            ''' </summary>
            Public Sub WriteDataToBINFile(Optional ByRef Filename As String = "", Optional ByVal Append As Boolean = False, Optional ByRef FormOutput As Boolean = False, Optional ByRef Status As StatusBar = Nothing, Optional ByRef Progress As ProgressBar = Nothing, Optional ByRef SortData As Boolean = False, Optional ByVal BoolTimestepsToOutput As Boolean() = Nothing) 'Writes variable length submodel ID, variable length nodes, variable length timesteps, and Variable length data stream to a file
                'how to write data to file
                'Type        Size
                'Byte         1            *Datatype code- Data written by this subroutine can be in one of 5 formats:
                '                           0-32 bit dataset
                '                           1-double precision dataset
                '                           2-32 bit with time unit and length unit datasets
                '                           3-double precision with time and lengthunit datasets
                '                           15-32bit sink data
                'Byte         1            *SubModel ID length
                'Integer      4            * # of Constant Nodes
                'Integer      4            * # of Varying Nodes
                'Integer      4            * # of Timesteps
                'String       n            *Each ID String
                'Integer      4            *Integer representations of first string
                'Integer      4            *Integer representations of second string
                'Single       4            *Weight of Each Node (omit if not qi)
                'and so on
                'Single       4            *Time at first timestep       *notes that first timestep is not necessarily the zeroth timestep
                'Double       8            *Time at first timestep       *Only written if datatype is 1
                'Single       4            *Length at first timestep
                'Double       8            *Length at first timestep
                'Single       4            *Time at second timestep      *notes that first timestep is not necessarily the zeroth timestep
                'Double       8            *Time at second timestep      *Only written if datatype is 1
                'Single       4            *Length at second timestep
                'Double       8            *Length at second timestep
                'and so on
                Dim x As Integer, TmpSub As String, STR12 As String
                Dim ToCVRLoc As Integer, EqSinkN As String()
                Dim EqSinkQArr As String(), EqSinkStdArr As String()
                Dim DV1 As String(), HN1 As Integer(), DV2 As String(), HN2 As Integer()
                Dim DV3 As String(), HN3 As Integer(), DV4 As String(), HN4 As Integer()
                Dim FoundOne As Boolean = True, Ctr As Integer, b As Boolean, FS As FileStream
                Dim A As Long, H As Boolean = False
                Dim TMPlng As Long, NewNodSize As Short
                Dim TMPInt As Integer, TMPStr1 As String
                Dim ToCVRDataType As Byte, ToCVRDataFormat As Byte, OptimizeSetting As Byte
                Dim NoTimesteps2 As Integer, strSub As String
                Dim SubListSorted() As String, SubListSorted2() As Integer
                Dim SubListBytes() As Byte, NewNodeIndex As Integer
                Dim IntTmp1 As Integer, IntTmp2 As Integer, IntTmp3 As Integer, IntTmp4 As Integer
                Dim tmp As StreamReaderPlus = Nothing

                ' The file is opened before error handling is set up, so a failure to open it
                ' reaches the caller and not the message box below. OpenOrCreate does not truncate
                ' an existing file, which is what lets Append keep earlier data sets.
                If Filename = "" Then Filename = "c:\data.bin"
                FS = New FileStream(Filename, FileMode.OpenOrCreate)
                Dim BW As New BinaryWriter(FS)

                NewNodSize = 8 'default is 8
                ToCVRDataFormat = 0

                ' From here on, every runtime error goes to BuggEnd. It restores the preference,
                ' closes the file and shows the error instead of raising it.
                On Error GoTo BuggEnd

                'special procedure for sink data: need to reorder nodes and mark sink weightings
                If SourceParameter = "Sink" Then
                    ' Sink node lines are counted between the "C Eq Sink Nodes" marker and the
                    ' next marker. Then the arrays are sized from that count and filled from the
                    ' non-comment lines after the conductor sums marker.
                    tmp = New StreamReaderPlus(SourceFile)    'Create StreamReaderPlus object for working with files
                    Dim tmpString As String = tmp.ReadLine()                      'Read a single line, place in ()
                    Dim Remember As Boolean = False, Retrieve As Boolean = False
                    Dim tmpInt2 As Integer = 0
                    While Not IsNothing(tmpString)
                        ' This exact line ends both counting and reading, so the steady-state
                        ' block after it is not taken in.
                        If tmpString = "M     IF(NSOL.LE.1) THEN    $ Steady State Equivalent Sinks" Then
                            Retrieve = False : Remember = False
                        End If
                        If tmpString Like "C Eq Sink Nodes" Then
                            Remember = True
                        Else
                            If tmpString Like "C Eq Sink Conductor Sums from Radk File:*" Then
                                ' The count is used as the upper bound, so each array has one slot
                                ' more than the counted lines. The counter restarts at 0 for
                                ' filling.
                                Retrieve = True : Remember = False : ReDim EqSinkN(tmpInt2) : ReDim EqSinkStdArr(tmpInt2) : tmpInt2 = 0
                            Else
                                If tmpString Like "C Eq Sink Arrays from Radk File:*" Then
                                    Remember = False : Retrieve = False
                                Else
                                    ' Lines starting with C are comments and are neither counted
                                    ' nor parsed.
                                    If Not (tmpString Like "C*") Then
                                        If Remember Then
                                            tmpInt2 += 1
                                        Else
                                            If Retrieve Then
                                                ' Field 2 is the node, and field 3 is its value.
                                                EqSinkQArr = ParseString(tmpString, ",", x, True)
                                                EqSinkN(tmpInt2) = EqSinkQArr(2)
                                                If EqSinkQArr(3).IndexOf("$") <> -1 Then
                                                    ' This drops the "$" comment, then trims. Example:
                                                    ' "1.5 $x" has "$" at 4 and keeps "1.5".
                                                    EqSinkStdArr(tmpInt2) = EqSinkQArr(3).Substring(0, EqSinkQArr(3).IndexOf("$")).Trim
                                                Else
                                                    EqSinkStdArr(tmpInt2) = EqSinkQArr(3)
                                                End If
                                                tmpInt2 += 1
                                            End If
                                        End If
                                    End If
                                End If
                            End If
                        End If
                        tmpString = tmp.ReadLine()                     'Read next line
                    End While
                    tmp.Close()
                    tmp = Nothing
                    ' Sorts the sink node names and moves each value along with its node.
                    QuickSort(EqSinkN, 0, EqSinkN.GetUpperBound(0), True, 0, EqSinkStdArr, Nothing, Nothing, Nothing, -1, False, "tarpDataSet.WriteDataToBinFile")
                End If

                'calc total # of timesteps
                NoTimesteps2 = TimeSteps.GetUpperBound(0) + 1
                If Not IsNothing(BoolTimestepsToOutput) Then
                    NoTimesteps2 = 0
                    ' The flags are 1-based, and element 0 is never counted.
                    For A = 1 To BoolTimestepsToOutput.GetUpperBound(0)
                        If BoolTimestepsToOutput(A) Then NoTimesteps2 += 1
                    Next
                Else
                    ' Example: with 3 timesteps the array is sized 0 to 3, entries 1 to 3 are set
                    ' True, and NoTimesteps2 stays 3.
                    ReDim BoolTimestepsToOutput(NoTimesteps2)
                    For A = 1 To BoolTimestepsToOutput.GetUpperBound(0)
                        BoolTimestepsToOutput(A) = True
                    Next
                End If


                'sort SubmodelList for keying below
                NewNodSize = 8          'to compensate for an overheads-only routine- nothing should be written to the file until the final routine
                ' The later assignment wins: names are padded or cut to 256 characters, and the
                ' data format below becomes 2.
                NewNodSize = 256        'to compensate for an overheads-only routine- nothing should be written to the file until the final routine
                ' This is a sorted copy that keeps each name's original index, so a node's
                ' submodel name can be found by BinarySearch and mapped back to its position in
                ' SubmodelList.
                ReDim SubListSorted(SubmodelList.GetUpperBound(0)) : ReDim SubListSorted2(SubmodelList.GetUpperBound(0))
                For A = 0 To SubmodelList.GetUpperBound(0)
                    SubListSorted(A) = SubmodelList(A) : SubListSorted2(A) = A
                Next
                QuickSort(SubListSorted, 0, SubmodelList.GetUpperBound(0), True, Common.CompareOptions.LongThenString, SubListSorted2, Nothing, Nothing, Nothing, -1, False, "WriteDataToBINFile")

                If Filename = "" Then Filename = "c:\data.bin"

                ' Saved so that both exit paths can write it back into the shared preference.
                OptimizeSetting = tarpPreference.OptimizeDataStorage 'should always be 1

                If FormOutput Then                    'Display form progress indicators if this option selected
                    If Not IsNothing(Progress) Then Progress.Visible = True : Progress.Value = 0 : Progress.Refresh()
                    If Not IsNothing(Status) Then Status.Panels(0).Text = "Storing data in binary file.." : Status.Panels(2).Text = "0%" : Status.Refresh()
                    System.Windows.Forms.Application.DoEvents()
                    ' DoEvents lets a cancel click clear IsRunning. A cancel here comes before
                    ' anything is written, though the file is already open or created.
                    If Not IsRunning Then
                        If Not IsNothing(LogStream) Then LogStream.WriteLine("User Cancelled operation")
                        GoTo BuggAlot
                    End If
                End If

                ToCVRDataFormat = 0
                ' NewNodSize is always 256 here, so the format is always 2, and times and values
                ' go out as 4-byte Singles.
                If NewNodSize = 256 Then ToCVRDataFormat = 2

                ' Without Append, the opened file is emptied and writing starts at offset 0.
                If Append Then
                    FS.Position = FS.Length
                Else
                    FS.SetLength(0)
                End If
                strSub = "Start:" & FS.Position

                'for each node, determine if it is constant or Varying
                ToCVRLoc = 0
                ReDim SubListBytes(NodeNosI.GetUpperBound(0))
                If tarpPreference.OptimizeDataStorage = 1 And ConstantData.GetUpperBound(0) > 1 Then ToCVRLoc = ConstantNodeList.GetUpperBound(0) + 1                     'ToCVRLoc is a count of the constant nodes

                'Sort the output nodes if requested
                If SortData And tarpPreference.OptimizeDataStorage = 0 Then 'ToCVRLoc being nonzero or the ConstantsIndices() array being used previously sort data into two classes: pre-defined and non-predefined
                    ReDim VaryingNodeList(NodeNosI.GetUpperBound(0) - ToCVRLoc)
                    ReDim ConstantNodeList(ToCVRLoc)
                    Ctr = 0 : NewNodeIndex = 0
                    For A = 0 To NodeNosI.GetUpperBound(0)      'determine which nodes are varying and are constants, should use IsNumeric to determine this
                        If SubListBytes(A) <> 0 Then        'defined nodes belong to varying class
                            VaryingNodeList(NewNodeIndex) = NodeNosI(A)
                            VaryingNodeIndexes(NewNodeIndex) = A : NewNodeIndex += 1
                        Else            'undefined nodes belong to constant class
                            ConstantNodeList(Ctr) = NodeNosI(A)
                            ConstantNodeIndexes(Ctr) = A : Ctr += 1
                        End If
                    Next
                Else
                    If SortData Then
                        ' A copy is needed because ConstantData is rearranged in place, and an
                        ' entry could be overwritten before it is read. Afterwards ConstantData is
                        ' in node-list order, the indexes run 0, 1, 2..., and both arrays are
                        ' trimmed to the node count. Example: indexes (4, 1) give ConstantData
                        ' (old 4, old 1) and indexes (0, 1).
                        Dim tmp3(ConstantNodeList.GetUpperBound(0)) As Single
                        For A = 0 To ConstantNodeList.GetUpperBound(0)
                            tmp3(A) = ConstantData(ConstantNodeIndexes(A)) : ConstantNodeIndexes(A) = A
                        Next
                        For A = 0 To ConstantNodeList.GetUpperBound(0)
                            ConstantData(A) = tmp3(A)
                        Next
                        ReDim Preserve ConstantNodeIndexes(ConstantNodeList.GetUpperBound(0)), ConstantData(ConstantNodeList.GetUpperBound(0))
                    End If
                End If

                If SortData Then  'Sort the two classes of nodes, constant and non-constant
                    If H = False Then
                        ' QuickSort moves the index arrays along with the names, so each value is
                        ' still found through its node's index after reordering. The Length checks
                        ' keep empty lists out of QuickSort.
                        If ConstantNodeList.Length > 0 Then QuickSort(ConstantNodeList, 0, ConstantNodeList.GetUpperBound(0), True, Common.CompareOptions.LongThenString, ConstantNodeIndexes, Nothing, Nothing, Nothing, -1, False, "WriteDataToBINFile")
                        If VaryingNodeList.Length > 0 Then QuickSort(VaryingNodeList, 0, VaryingNodeList.GetUpperBound(0), True, Common.CompareOptions.LongThenString, VaryingNodeIndexes, Nothing, Nothing, Nothing, -1, False, "WriteDataToBINFile")
                    Else
                        If ConstantNodeList.GetUpperBound(0) = 0 Then
                            ReDim DV1(Int(ConstantNodeList.GetUpperBound(0))), HN1(Int(ConstantNodeList.GetUpperBound(0))) 'divide output into two parts
                            ReDim DV2(0), HN2(0)
                            For A = 0 To Int(ConstantNodeList.GetUpperBound(0))
                                DV1(A) = ConstantNodeList(A) : HN1(A) = ConstantNodeIndexes(A)
                            Next
                        Else
                            ReDim DV1(Int(ConstantNodeList.GetUpperBound(0) / 2)), HN1(Int(ConstantNodeList.GetUpperBound(0) / 2)) 'divide output into two parts
                            ReDim DV2(ConstantNodeList.GetUpperBound(0) - Int(ConstantNodeList.GetUpperBound(0) / 2)), HN2(ConstantNodeList.GetUpperBound(0) - Int(ConstantNodeList.GetUpperBound(0) / 2))
                            For A = 0 To Int(ConstantNodeList.GetUpperBound(0) / 2)
                                DV1(A) = ConstantNodeList(A) : HN1(A) = ConstantNodeIndexes(A)
                            Next
                            For A = Int(ConstantNodeList.GetUpperBound(0) / 2) + 1 To ConstantNodeList.GetUpperBound(0)
                                DV2(A - Int(ConstantNodeList.GetUpperBound(0) / 2) - 1) = ConstantNodeList(A) : HN2(A - Int(ConstantNodeList.GetUpperBound(0) / 2) - 1) = ConstantNodeIndexes(A)
                            Next
                            If IsNothing(DV2(DV2.GetUpperBound(0))) Then 'if no data assigned to second array, resize the arrays to accomodate
                                ReDim Preserve DV2(DV2.GetUpperBound(0) - 1), HN2(HN2.GetUpperBound(0) - 1)
                            End If
                            QuickSort(DV1, 0, DV1.GetUpperBound(0), True, Common.CompareOptions.LongThenString, HN1, Nothing, Nothing, Nothing, -1, False, "WriteDataToBINFile") : QuickSort(DV2, 0, DV2.GetUpperBound(0), True, Common.CompareOptions.LongThenString, HN2, Nothing, Nothing, Nothing, -1, False, "WriteDataToBINFile")    'sort both arrays
                        End If
                        If VaryingNodeList.GetUpperBound(0) = 0 Then
                            ReDim DV3(Int(VaryingNodeList.GetUpperBound(0))), HN3(Int(VaryingNodeList.GetUpperBound(0))) 'divide output into two parts
                            ReDim DV4(0), HN4(0)
                            For A = 0 To Int(VaryingNodeList.GetUpperBound(0))
                                DV3(A) = VaryingNodeList(A) : HN3(A) = VaryingNodeIndexes(A)
                            Next
                        Else
                            ReDim DV3(Int(VaryingNodeList.GetUpperBound(0) / 2)), HN3(Int(VaryingNodeList.GetUpperBound(0) / 2)) 'divide output into two parts
                            ReDim DV4(VaryingNodeList.GetUpperBound(0) - Int(VaryingNodeList.GetUpperBound(0) / 2)), HN4(VaryingNodeList.GetUpperBound(0) - Int(VaryingNodeList.GetUpperBound(0) / 2))
                            For A = 0 To Int(VaryingNodeList.GetUpperBound(0) / 2)
                                DV3(A) = VaryingNodeList(A) : HN3(A) = VaryingNodeIndexes(A)
                            Next
                            For A = Int(VaryingNodeList.GetUpperBound(0) / 2) + 1 To VaryingNodeList.GetUpperBound(0)
                                DV4(A - Int(VaryingNodeList.GetUpperBound(0) / 2) - 1) = VaryingNodeList(A) : HN4(A - Int(VaryingNodeList.GetUpperBound(0) / 2) - 1) = VaryingNodeIndexes(A)
                            Next
                            If IsNothing(DV4(DV4.GetUpperBound(0))) Then 'if no data assigned to second array, resize the arrays to accomodate
                                ReDim Preserve DV4(DV4.GetUpperBound(0) - 1), HN4(HN4.GetUpperBound(0) - 1)
                            End If
                            QuickSort(DV3, 0, DV3.GetUpperBound(0), True, Common.CompareOptions.LongThenString, HN3, Nothing, Nothing, Nothing, -1, False, "WriteDataToBINFile") : QuickSort(DV4, 0, DV4.GetUpperBound(0), True, Common.CompareOptions.LongThenString, HN4, Nothing, Nothing, Nothing, -1, False, "WriteDataToBINFile")    'sort both arrays
                        End If
                    End If
                End If

                If SourceParameter = "T" Then ToCVRDataType = 0
                If SourceParameter = "Q" Then ToCVRDataType = 1
                If SourceParameter = "G" Then ToCVRDataType = 2
                If SourceParameter = "QS" Then ToCVRDataType = 3
                If SourceParameter = "QA" Then ToCVRDataType = 4
                If SourceParameter = "QE" Then ToCVRDataType = 5
                If SourceParameter = "QR" Then ToCVRDataType = 6
                If SourceParameter = "QI" Then ToCVRDataType = 7
                If SourceParameter = "GL" Then ToCVRDataType = 8
                If SourceParameter = "GR" Then ToCVRDataType = 9
                If SourceParameter = "Q""" Then ToCVRDataType = 10
                If SourceParameter = "C" Then ToCVRDataType = 12
                ' Later tests override earlier ones, so "Q" from a Desktop or TSS source becomes
                ' 13, not 1. A parameter that is not listed leaves the code at 0, the same as "T".
                If SourceParameter = "Q" And (SourceFormat = "Desktop" Or SourceFormat = "TSS") Then ToCVRDataType = 13
                If SourceParameter = "BL" And SourceFormat = "TARP" Then ToCVRDataType = 14             'liquid boil off data
                If SourceParameter = "Sink" And SourceFormat = "TARP" Then ToCVRDataType = 15

                ToCVRLoc = ConstantNodeList.GetUpperBound(0) + 1
                BW.Write(ToCVRDataType)
                BW.Write(ToCVRDataFormat)
                ' This is the upper bound, which equals the number of names written, because index
                ' 0 of SubmodelList is never written. CByte overflows above 255, and that error
                ' goes to BuggEnd with part of the header already in the file.
                BW.Write(CByte(SubmodelList.GetUpperBound(0)))
                BW.Write(ToCVRLoc)
                If tarpPreference.OptimizeDataStorage = 1 Then
                    ' An empty varying list is replaced by one "" entry so the later
                    ' VaryingNodeList(0) tests have an element to read. Elsewhere in this method,
                    ' a single "" entry means there are no varying nodes.
                    If VaryingNodeList.GetUpperBound(0) = -1 Then
                        BW.Write(0)
                        ReDim VaryingNodeList(0) : VaryingNodeList(0) = ""
                    Else
                        If VaryingNodeList(0) = "" And VaryingNodeList.GetUpperBound(0) = 0 Then BW.Write(0) Else BW.Write(VaryingNodeList.GetUpperBound(0) + 1)              'write out # varying nodes
                    End If
                Else
                    ' Here the varying count is all nodes minus the constant count.
                    BW.Write(NodeNosI.GetUpperBound(0) - ToCVRLoc + 1)              'write out # varying nodes
                End If
                ' Written as a 16-bit Short, so this field takes 2 bytes in the file. More than
                ' 32767 selected timesteps overflows CShort, and that error goes to BuggEnd.
                BW.Write(CShort(NoTimesteps2))
                strSub &= vbCrLf & "After Header:" & FS.Position
                For A = 1 To SubmodelList.GetUpperBound(0)
                    TmpSub = SubmodelList(A)
                    If TmpSub.Length <= NewNodSize Then
                        TmpSub &= Space(NewNodSize - TmpSub.Length)
                    Else
                        TmpSub = TmpSub.Substring(0, NewNodSize)
                    End If
                    ' BinaryWriter puts a 7-bit encoded length before each string. A 256-character
                    ' ASCII name therefore takes 2 + 256 = 258 bytes, and a non-ASCII character
                    ' takes more than one byte.
                    BW.Write(TmpSub)
                Next
                strSub &= vbCrLf & "After SubmodelList:" & FS.Position
                If tarpPreference.OptimizeDataStorage = 1 Then
                    If SortData Or FoundOne Then
                        For A = 0 To ConstantNodeList.GetUpperBound(0)
                            ' Node IDs have the form submodel.number. The text before the first
                            ' "." with "-" removed names the submodel, and the text after it is
                            ' written as a 32-bit Integer; "AB.12" gives submodel "AB" and number
                            ' 12. An ID without "." raises an error.
                            TMPStr1 = ConstantNodeList(A).Substring(0, ConstantNodeList(A).IndexOf(".")).Replace("-", "")
                            TMPInt = BinarySearch(TMPStr1, SubListSorted, 0, -1, 0)
                            If TMPInt = -1 Then Throw New InvalidOperationException("Submodel not found: " & TMPStr1)
                            TMPInt = SubListSorted2(TMPInt)
                            ' The original position in SubmodelList is stored as one byte, so it
                            ' must be 255 or less.
                            BW.Write(CByte(TMPInt))
                            BW.Write(CInt(ConstantNodeList(A).Substring(ConstantNodeList(A).IndexOf(".") + 1)))
                            If ToCVRDataType = 15 Then
                                STR12 = EqSinkStdArr(BinarySearch(ConstantNodeList(A), EqSinkN, 0, -1, 0))
                                ' Non-numeric weightings are written as 0.0 so every node still
                                ' gets its 4-byte weight.
                                If Not IsNumeric(STR12) Then STR12 = "0.0"
                                BW.Write(CSng(STR12))
                            End If
                        Next
                        For A = 0 To VaryingNodeList.GetUpperBound(0)
                            ' When element 0 is the "" placeholder, no varying node is written.
                            If VaryingNodeList(0) <> "" Then
                                TMPStr1 = VaryingNodeList(A).Substring(0, VaryingNodeList(A).IndexOf(".")).Replace("-", "")
                                TMPInt = BinarySearch(TMPStr1, SubListSorted, 0, -1, 0)
                                If TMPInt = -1 Then Throw New InvalidOperationException("Submodel not found: " & TMPStr1)
                                TMPInt = SubListSorted2(TMPInt)
                                BW.Write(CByte(TMPInt))
                                BW.Write(CInt(VaryingNodeList(A).Substring(VaryingNodeList(A).IndexOf(".") + 1)))
                                If ToCVRDataType = 15 Then
                                    ' Each node's weight is its conductor sum read from the sink file.
                                    STR12 = EqSinkStdArr(BinarySearch(VaryingNodeList(A), EqSinkN, 0, -1, 0))
                                    If Not IsNumeric(STR12) Then STR12 = "0.0"
                                    BW.Write(CSng(STR12))
                                End If
                            End If
                        Next
                    Else
                        For A = 0 To ConstantNodeList.GetUpperBound(0)            'if data have been arranged in the indexes arrays, write out the constant data first, varying data second
                            'If it's a varying node, don't write it out yet
                            If Not BinarySearch(ConstantNodeList(A), VaryingNodeList, 0, -1, 0) <> -1 Then
                                BW.Write(CByte(NodeSubmodelsI(A)))
                                BW.Write(NodeNosI(A))
                            End If
                        Next
                        For A = 0 To ConstantNodeList.GetUpperBound(0)
                            'If it's a constant node, don't write it out now
                            If Not BinarySearch(ConstantNodeList(A), VaryingNodeList, 0, -1, 0) = -1 Then
                                BW.Write(CByte(NodeSubmodelsI(A)))
                                BW.Write(NodeNosI(A))
                            End If
                        Next
                    End If
                Else
                    If SortData Then        'Sort the two classes of nodes, constant and non-constant
                        For A = 0 To ConstantNodeList.GetUpperBound(0)
                            BW.Write(CByte(NodeSubmodelsI(ConstantNodeIndexes(A))))
                            BW.Write(NodeNosI(ConstantNodeIndexes(A)))
                        Next
                        For A = 0 To VaryingNodeList.GetUpperBound(0)
                            If VaryingNodeList(0) <> "" Then
                                TMPStr1 = VaryingNodeList(A).Substring(0, VaryingNodeList(A).IndexOf("."))
                                TMPInt = BinarySearch(TMPStr1, SubListSorted, 0, -1, 0)
                                If TMPInt = -1 Then Throw New InvalidOperationException("Submodel not found: " & TMPStr1)
                                TMPInt = SubListSorted2(TMPInt)
                                BW.Write(CByte(TMPInt))
                                BW.Write(CInt(VaryingNodeList(A).Substring(VaryingNodeList(A).IndexOf(".") + 1)))
                            End If
                        Next
                    Else
                        For A = 0 To NodeNosI.GetUpperBound(0)        'if data have not been arranged in the indexes arrays, write out the data sequentially
                            If SubListBytes(A) = 0 Then
                                BW.Write(CByte(NodeSubmodelsI(A)))
                                BW.Write(NodeNosI(A))
                            End If
                        Next
                        For A = 0 To NodeNosI.GetUpperBound(0)
                            If SubListBytes(A) = 1 Then
                                BW.Write(CByte(NodeSubmodelsI(A)))
                                BW.Write(NodeNosI(A))
                            End If
                        Next
                    End If
                End If
                strSub &= vbCrLf & "After Nodes:" & FS.Position
                'break out of loop here
                b = False
                For TmpLng = 1 To NoTimesteps              'iterate for each timestep...
                    ' Flag TmpLng belongs to TimeSteps(TmpLng - 1) and to column TmpLng - 1 of
                    ' VaryingData. A caller-supplied flag array must reach index NoTimesteps.
                    If BoolTimestepsToOutput(TmpLng) Then
                        If IsNumericPlus(TimeSteps(TmpLng - 1)) Then
                            ' Only one of these four writes runs. Formats 0 and 2 use a 4-byte
                            ' Single, and formats 1 and 3 use an 8-byte Double.
                            If ToCVRDataFormat = 0 Then BW.Write(CSng(TimeSteps(TmpLng - 1))) 'write out time
                            If ToCVRDataFormat = 1 Then BW.Write(CDbl(TimeSteps(TmpLng - 1))) 'write out time
                            If ToCVRDataFormat = 2 Then BW.Write(CSng(TimeSteps(TmpLng - 1))) 'write out time
                            If ToCVRDataFormat = 3 Then BW.Write(CDbl(TimeSteps(TmpLng - 1))) 'write out time
                        Else
                            ' A time that is not numeric is written as -99999 so the record keeps
                            ' its size.
                            If ToCVRDataFormat = 0 Then BW.Write(CSng(-99999)) 'write out time
                            If ToCVRDataFormat = 1 Then BW.Write(CDbl(-99999)) 'write out time
                            If ToCVRDataFormat = 2 Then BW.Write(CSng(-99999)) 'write out time
                            If ToCVRDataFormat = 3 Then BW.Write(CDbl(-99999)) 'write out time
                        End If
                        ' Constant values are written only while b is False, so they appear once,
                        ' right after the first output time value; every later timestep holds only
                        ' its time and its varying values.
                        If tarpPreference.OptimizeDataStorage = 1 Then
                            If H = True And b = False Then
                                If IsNothing(DV1(0)) Then IntTmp1 = 1 Else IntTmp1 = 0
                                If IsNothing(DV2(0)) Then IntTmp2 = 1 Else IntTmp2 = 0
                                Do While IntTmp1 <= DV1.GetUpperBound(0) Or IntTmp2 <= DV2.GetUpperBound(0)
                                    If IntTmp1 > DV1.GetUpperBound(0) Then
                                        If b = False Then
                                            If ToCVRDataFormat = 0 Then BW.Write(CSng(ConstantData(HN2(IntTmp2)))) 'write out constant data in UI order
                                            If ToCVRDataFormat = 1 Then BW.Write(CDbl(ConstantData(HN2(IntTmp2)))) 'write out constant data in UI order
                                            If ToCVRDataFormat = 2 Then BW.Write(CSng(ConstantData(HN2(IntTmp2)))) 'write out constant data in UI order
                                            If ToCVRDataFormat = 3 Then BW.Write(CDbl(ConstantData(HN2(IntTmp2)))) 'write out constant data in UI order
                                        End If
                                        IntTmp2 += 1
                                    Else
                                        If IntTmp2 > DV2.GetUpperBound(0) Then
                                            If b = False Then
                                                If ToCVRDataFormat = 0 Then BW.Write(CSng(ConstantData(HN1(IntTmp1)))) 'write out constant data in UI order
                                                If ToCVRDataFormat = 1 Then BW.Write(CDbl(ConstantData(HN1(IntTmp1)))) 'write out constant data in UI order
                                                If ToCVRDataFormat = 2 Then BW.Write(CSng(ConstantData(HN1(IntTmp1)))) 'write out constant data in UI order
                                                If ToCVRDataFormat = 3 Then BW.Write(CDbl(ConstantData(HN1(IntTmp1)))) 'write out constant data in UI order
                                            End If
                                            IntTmp1 += 1
                                        Else
                                            If CompareValues(DV1(IntTmp1), DV2(IntTmp2), ">", Common.CompareOptions.LongThenString) Then
                                                If b = False Then
                                                    If ToCVRDataFormat = 0 Then BW.Write(CSng(ConstantData(HN2(IntTmp2)))) 'write out constant data in UI order
                                                    If ToCVRDataFormat = 1 Then BW.Write(CDbl(ConstantData(HN2(IntTmp2)))) 'write out constant data in UI order
                                                    If ToCVRDataFormat = 2 Then BW.Write(CSng(ConstantData(HN2(IntTmp2)))) 'write out constant data in UI order
                                                    If ToCVRDataFormat = 3 Then BW.Write(CDbl(ConstantData(HN2(IntTmp2)))) 'write out constant data in UI order
                                                End If
                                                IntTmp2 += 1
                                            Else
                                                If b = False Then
                                                    If ToCVRDataFormat = 0 Then BW.Write(CSng(ConstantData(HN1(IntTmp1)))) 'write out constant data in UI order
                                                    If ToCVRDataFormat = 1 Then BW.Write(CDbl(ConstantData(HN1(IntTmp1)))) 'write out constant data in UI order
                                                    If ToCVRDataFormat = 2 Then BW.Write(CSng(ConstantData(HN1(IntTmp1)))) 'write out constant data in UI order
                                                    If ToCVRDataFormat = 3 Then BW.Write(CDbl(ConstantData(HN1(IntTmp1)))) 'write out constant data in UI order
                                                End If
                                                IntTmp1 += 1
                                            End If
                                        End If
                                    End If
                                Loop
                            Else
                                'if data have been arranged in the indexes arrays, write out the constant data first, varying data second
                                For A = 0 To ConstantNodeList.GetUpperBound(0)
                                    If b = False Then
                                        If ToCVRDataFormat = 0 Then BW.Write(CSng(ConstantData(ConstantNodeIndexes(A)))) 'write out constant data in UI order
                                        If ToCVRDataFormat = 1 Then BW.Write(CDbl(ConstantData(ConstantNodeIndexes(A)))) 'write out constant data in UI order
                                        If ToCVRDataFormat = 2 Then BW.Write(CSng(ConstantData(ConstantNodeIndexes(A)))) 'write out constant data in UI order
                                        If ToCVRDataFormat = 3 Then BW.Write(CDbl(ConstantData(ConstantNodeIndexes(A)))) 'write out constant data in UI order
                                    End If
                                Next
                            End If
                        End If
                        If tarpPreference.OptimizeDataStorage = 1 Then
                            ' Varying values are written for every output timestep, read from
                            ' column TmpLng - 1.
                            If Not IsNothing(VaryingNodeList(0)) And VaryingNodeList(0) <> "" Then
                                If H = True Then
                                    'if data have been arranged in the indexes arrays, write out the constant data first, varying data second
                                    IntTmp3 = 0 : IntTmp4 = 0
                                    While IntTmp3 <= DV3.GetUpperBound(0) Or IntTmp4 <= DV4.GetUpperBound(0)
                                        If IntTmp3 > DV3.GetUpperBound(0) Then
                                            If ToCVRDataFormat = 0 Then BW.Write(CSng(VaryingData(HN4(IntTmp4), TmpLng - 1))) 'write out varying data in SI order
                                            If ToCVRDataFormat = 1 Then BW.Write(CDbl(VaryingData(HN4(IntTmp4), TmpLng - 1))) 'write out varying data in SI order
                                            If ToCVRDataFormat = 2 Then BW.Write(CSng(VaryingData(HN4(IntTmp4), TmpLng - 1))) 'write out varying data in SI order
                                            If ToCVRDataFormat = 3 Then BW.Write(CDbl(VaryingData(HN4(IntTmp4), TmpLng - 1))) 'write out varying data in SI order
                                            IntTmp4 += 1
                                        ElseIf IntTmp4 > DV4.GetUpperBound(0) Then
                                            If ToCVRDataFormat = 0 Then BW.Write(CSng(VaryingData(HN3(IntTmp3), TmpLng - 1))) 'write out varying data in SI order
                                            If ToCVRDataFormat = 1 Then BW.Write(CDbl(VaryingData(HN3(IntTmp3), TmpLng - 1))) 'write out varying data in SI order
                                            If ToCVRDataFormat = 2 Then BW.Write(CSng(VaryingData(HN3(IntTmp3), TmpLng - 1))) 'write out varying data in SI order
                                            If ToCVRDataFormat = 3 Then BW.Write(CDbl(VaryingData(HN3(IntTmp3), TmpLng - 1))) 'write out varying data in SI order
                                            IntTmp3 += 1
                                        Else
                                            If CompareValues(DV3(IntTmp3), DV4(IntTmp4), ">", Common.CompareOptions.LongThenString) Then
                                                If ToCVRDataFormat = 0 Then BW.Write(CSng(VaryingData(HN4(IntTmp4), TmpLng - 1))) 'write out varying data in SI order
                                                If ToCVRDataFormat = 1 Then BW.Write(CDbl(VaryingData(HN4(IntTmp4), TmpLng - 1))) 'write out varying data in SI order
                                                If ToCVRDataFormat = 2 Then BW.Write(CSng(VaryingData(HN4(IntTmp4), TmpLng - 1))) 'write out varying data in SI order
                                                If ToCVRDataFormat = 3 Then BW.Write(CDbl(VaryingData(HN4(IntTmp4), TmpLng - 1))) 'write out varying data in SI order
                                                IntTmp4 += 1
                                            Else
                                                If ToCVRDataFormat = 0 Then BW.Write(CSng(VaryingData(HN3(IntTmp3), TmpLng - 1))) 'write out varying data in SI order
                                                If ToCVRDataFormat = 1 Then BW.Write(CDbl(VaryingData(HN3(IntTmp3), TmpLng - 1))) 'write out varying data in SI order
                                                If ToCVRDataFormat = 2 Then BW.Write(CSng(VaryingData(HN3(IntTmp3), TmpLng - 1))) 'write out varying data in SI order
                                                If ToCVRDataFormat = 3 Then BW.Write(CDbl(VaryingData(HN3(IntTmp3), TmpLng - 1))) 'write out varying data in SI order
                                                IntTmp3 += 1
                                            End If
                                        End If
                                    End While
                                Else
                                    For A = 0 To VaryingNodeList.GetUpperBound(0)
                                        If VaryingNodeList(0) <> "" Then
                                            If ToCVRDataFormat = 0 Then BW.Write(CSng(VaryingData(VaryingNodeIndexes(A), TmpLng - 1))) 'write out varying data in UI order
                                            If ToCVRDataFormat = 1 Then BW.Write(CDbl(VaryingData(VaryingNodeIndexes(A), TmpLng - 1))) 'write out varying data in UI order
                                            If ToCVRDataFormat = 2 Then BW.Write(CSng(VaryingData(VaryingNodeIndexes(A), TmpLng - 1))) 'write out varying data in UI order
                                            If ToCVRDataFormat = 3 Then BW.Write(CDbl(VaryingData(VaryingNodeIndexes(A), TmpLng - 1))) 'write out varying data in UI order
                                        End If
                                    Next
                                End If
                            End If
                        End If
                        If FormOutput Then
                            ' Percent over all timesteps, selected or not: timestep 5 of 20 gives
                            ' 25.
                            If Not IsNothing(Progress) Then Progress.Value = Format(TmpLng / NoTimesteps * 100, "0") : Progress.Refresh()
                            If Not IsNothing(Status) Then Status.Panels(0).Text = "Storing data in binary file.." : Status.Panels(2).Text = Format(TmpLng / NoTimesteps * 100, "0") & "%" : Status.Refresh()
                            System.Windows.Forms.Application.DoEvents()
                            If Not IsRunning Then
                                If Not IsNothing(LogStream) Then LogStream.WriteLine("User Cancelled operation")
                                ' Leaving here keeps the timesteps written so far. The header
                                ' already holds the full selected count, so a cancelled file holds
                                ' fewer timesteps than it declares.
                                Exit For
                            End If
                        End If
                        strSub &= vbCrLf & "After Timestep " & TmpLng.ToString & ":" & FS.Position
                        ' b is set only after a timestep has actually been written, so a timestep
                        ' skipped by BoolTimestepsToOutput does not use up the one chance to write
                        ' the constant values.
                        b = True
                    End If
                Next
' Reached both on completion and on cancel.
BuggAlot:       tarpPreference.OptimizeDataStorage = OptimizeSetting 'reset to original value
                ' Closing the writer flushes its buffer and also closes FS.
                If Not IsNothing(BW) Then BW.Close()      'Close writer
                If Not IsNothing(FS) Then FS.Close()      'Close file
                If Not IsNothing(Progress) Then Progress.Visible = False
                ' Keeps the normal and cancel paths from running into the error handler.
                Exit Sub

                'Errorhandling routine
BuggEnd:        tarpPreference.OptimizeDataStorage = OptimizeSetting 'reset to original value
                If Not IsNothing(tmp) Then tmp.Close()
                If Not IsNothing(BW) Then BW.Close()      'Close writer
                If Not IsNothing(FS) Then FS.Close()      'Close file
                If Not IsNothing(Progress) Then Progress.Visible = False
                ' The error is shown and not raised again, so the caller returns normally and the
                ' part of the file written so far stays on disk.
                MsgBox("Error in WriteDataToBINFile Method of DataSet object:" & vbCrLf & Err.Description)
            End Sub
        End Class
    End Class
End Class
