' Builds a binary heatmap file from a thermal model and reads such a file back into the session's
' datasets. MakeBinaryHeatmap picks a source for temperatures, heats and conductances and narrows
' each to a subnetwork. It writes them into FileName in that order, then appends a conductor block
' of sorted submodel names and node pairs. LoadBHFData walks the file from offset 0, peeking one
' marker byte per block and passing the running offset to Temps, Heats, Conds, Caps and finally
' the network. Both methods work on the shared Temps, Heats and Conds members, and
' MakeBinaryHeatmap stops early whenever IsRunning turns false.
Option Strict Off
Option Explicit On

Imports System.IO
Partial Public Class tarpSession
    Inherits System.Windows.Forms.Control
    Partial Public Class tarpBinaryHeatMapCollection
        Inherits CollectionBase
        'Each in the collection defines a binary heatmap to create
        Partial Public Class tarpBinaryHeatMap
            ''' <summary>
            ''' Writes FileName in stages: temperatures, heats, conductances, then the conductor
            ''' block. When LocalGroups is not passed it falls back first to Temps.LocalGroups, then
            ''' to tarpGroups. Each stage after the temperatures checks IsRunning and jumps to
            ''' bailOut when it is false, so a cancelled run leaves a file holding only the stages
            ''' already written. Direct uses of Progress and Status are guarded against Nothing.
            ''' </summary>
            Sub MakeBinaryHeatmap(Optional ByRef FormOutput As Boolean = False, Optional ByRef Status As StatusBar = Nothing, _
                                   Optional ByRef Progress As ProgressBar = Nothing, Optional ByRef LocalGroups As tarpGroupCollection = Nothing)
                ' Local model; ReadModel fills it before FindSubNetwork only when NodeSubNetwork
                ' has more than one entry, otherwise FindSubNetwork runs on the freshly created
                ' model.
                Dim TMMNetwork As ThermalModel
                TMMNetwork = New ThermalModel
                If IsNothing(LocalGroups) And Not IsNothing(Temps.LocalGroups) Then
                    LocalGroups = Temps.LocalGroups
                ElseIf IsNothing(LocalGroups) And Not IsNothing(tarpGroups) Then
                    LocalGroups = tarpGroups
                End If

                Dim oSC As New Common.FSO2

                ' Filled by FindSubNetwork, then used to subset the conductances and passed to
                ' CompressSubNetwork before the conductor block is written.
                Dim SubNetwork() As String = New String(100) {}
                ' Starts with a single slot. An upper bound still at 0 after FindSubNetwork is
                ' treated below as no node subset, so Temps and Heats then stay unfiltered.
                Dim SubNetworkNodes() As String = New String(0) {}
                Dim FS As FileStream
                Dim BW As BinaryWriter
                Dim SN1 As String
                Dim SN2 As String
                Dim SNIndx As Integer
                ' Any error shows a message, breaks only under a debugger, then closes the streams. FileName may be
                ' left partly written.
                On Error GoTo OutOfHere
                ' GetUpperBound(0) > 0 means at least two elements, so a single-entry
                ' NodeSubNetwork skips this read.
                If NodeSubNetwork.GetUpperBound(0) > 0 Then
                    TMMNetwork.FileName = TMMInputFile
                    TMMNetwork.FileType = TMMFormat
                    TMMNetwork.ReadModel(False, True, False, FormOutput, Status, Progress)
                End If

                TMMNetwork.FindSubNetwork(NodeSubNetwork, SubNetworkLevels, BoundaryNodes, SubNetworkNodes, SubNetwork, LocalGroups, False)
                ' Deleting an existing file lets the dataset writes below start from a fresh file
                ' rather than one left by an earlier run.
                If oSC.FileExists(FileName) Then Kill(FileName)

                ' The explicit temperature file is used only when its name and format are both
                ' non-blank and the file exists. A missing name, blank text or absent file all
                ' fall back to TMMOutputFile with TMMFormat, and parameter "T" is set on every
                ' branch.
                If IsNothing(TempFileName) Or IsNothing(TempFormat) Then
                    Temps.SourceFile = TMMOutputFile
                    Temps.SourceFormat = TMMFormat
                    Temps.SourceParameter = "T"
                Else
                    If Not TempFileName.Trim = "" AndAlso oSC.FileExists(TempFileName) AndAlso Not TempFormat.Trim = "" Then
                        Temps.SourceFile = TempFileName
                        Temps.SourceFormat = TempFormat
                        Temps.SourceParameter = "T"
                    Else
                        Temps.SourceFile = TMMOutputFile
                        Temps.SourceFormat = TMMFormat
                        Temps.SourceParameter = "T"
                    End If
                End If
                Temps.SheetName = "Temp"
                Temps.GetCSVData(FormOutput:=FormOutput, Status:=Status, Progress:=Progress, RemoveCase:=True)
                ' Only Temps and Heats are filtered by SubNetworkNodes; the conductances below use
                ' SubNetwork instead.
                If SubNetworkNodes.GetUpperBound(0) <> 0 Then Temps.MakeNodeSubset(SubNetworkNodes)

                ReDim TimestepsToOutput(Temps.NoTimesteps)
                For I As Integer = 1 To Temps.NoTimesteps
                    TimestepsToOutput(I) = Temps.OutputTimeStepsBool(I - 1)
                Next

                ' All three dataset writes pass the same FileName, the same True flag and SortData
                ' False, in temperature, heat, conductance order.
                Temps.WriteDataToBINFile(FileName, True, FormOutput, Status, Progress, SortData:=False, BoolTimestepsToOutput:=TimestepsToOutput)
                If Not IsRunning Then GoTo bailOut

                'Load the Heats
                If IsNothing(HeatFileName) Or IsNothing(HeatFormat) Then
                    Heats.SourceFile = TMMOutputFile
                    Heats.SourceFormat = TMMFormat
                    Heats.SourceParameter = "Q"
                Else
                    ' An explicit heat file is used under the same rule as for temperatures;
                    ' otherwise TMMOutputFile and TMMFormat supply the "Q" data.
                    If Not HeatFileName.Trim = "" AndAlso oSC.FileExists(HeatFileName) AndAlso Not HeatFormat.Trim = "" Then
                        Heats.SourceFile = HeatFileName
                        Heats.SourceFormat = HeatFormat
                        Heats.SourceParameter = "Q"
                    Else
                        Heats.SourceFile = TMMOutputFile
                        Heats.SourceFormat = TMMFormat
                        Heats.SourceParameter = "Q"
                    End If
                End If
                Heats.SheetName = "Heat"
                Heats.GetCSVData(FormOutput:=FormOutput, Status:=Status, Progress:=Progress, RemoveCase:=True)
                If SubNetworkNodes.GetUpperBound(0) <> 0 Then Heats.MakeNodeSubset(SubNetworkNodes)
                Heats.WriteDataToBINFile(FileName, True, FormOutput, Status, Progress, SortData:=False, BoolTimestepsToOutput:=TimestepsToOutput)
                ' Heats and Conds are cleared after writing, but Temps is not, because its
                ' OutputTimeStepsBool is read again for the conductances.
                Heats.Clear()
                If Not IsRunning Then GoTo bailOut

                'Load the Conductivities
                If IsNothing(CondFileName) Or IsNothing(CondFormat) Then
                    Conds.SourceFile = TMMOutputFile
                    Conds.SourceFormat = TMMFormat
                    Conds.SourceParameter = "G"
                Else
                    ' Same selection rule again, with CondFileName, CondFormat and parameter "G".
                    If Not CondFileName.Trim = "" AndAlso oSC.FileExists(CondFileName) AndAlso Not CondFormat.Trim = "" Then
                        Conds.SourceFile = CondFileName
                        Conds.SourceFormat = CondFormat
                        Conds.SourceParameter = "G"
                    Else
                        Conds.SourceFile = TMMOutputFile
                        Conds.SourceFormat = TMMFormat
                        Conds.SourceParameter = "G"
                    End If
                End If
                Conds.SheetName = "Cond"

                Conds.GetCSVData(FormOutput:=FormOutput, Status:=Status, Progress:=Progress, RemoveCase:=True)
                ' Conductances are filtered only when SubNetwork's upper bound is not 0. Its
                ' initial 101 slots give an upper bound of 100, so the filter applies unless
                ' FindSubNetwork leaves it with a single slot.
                If SubNetwork.GetUpperBound(0) <> 0 Then
                    Conds.MakeNodeSubset(SubNetwork)
                End If

                ' Conds take the temperature timestep flags element by element, so both datasets
                ' share one selection.
                ReDim Conds.OutputTimeStepsBool(Temps.OutputTimeStepsBool.GetUpperBound(0))
                For I As Integer = 0 To Conds.OutputTimeStepsBool.GetUpperBound(0)
                    Conds.OutputTimeStepsBool(I) = Temps.OutputTimeStepsBool(I)
                Next

                ' TimestepsToOutput's upper bound still equals the temperature timestep count.
                ' When the conductance count differs, the array is rebuilt to select only the last
                ' conductance timestep. With Conds.NoTimesteps = 1 it has two slots and slot 1 is
                ' True. With 4, slots 1 to 3 are False and slot 4 is True; slot 0 stays False.
                If Not Conds.NoTimesteps = TimestepsToOutput.GetUpperBound(0) Then
                    ReDim TimestepsToOutput(Conds.NoTimesteps)
                    For I As Integer = 0 To Conds.NoTimesteps - 1
                        TimestepsToOutput(I + 1) = False
                        If I = Conds.NoTimesteps - 1 Then
                            TimestepsToOutput(I + 1) = True
                        End If
                    Next
                End If
                Conds.WriteDataToBINFile(FileName, True, FormOutput, Status, Progress, SortData:=False, BoolTimestepsToOutput:=TimestepsToOutput)
                Conds.Clear()
                If Not IsRunning Then GoTo bailOut

                ' Both collections are cleared before the reread, so the conductor list reflects
                ' only this read of TMMInputFile and nothing already in them.
                TMMNetwork.FileName = TMMInputFile
                TMMNetwork.FileType = TMMFormat
                TMMNetwork.tmmConductors.Clear()
                TMMNetwork.tmmNodes.Clear()
                TMMNetwork.ReadModel(False, True, False, FormOutput, Status, Progress)

                ' Collects every distinct submodel name found on conductors. It is kept sorted
                ' after each insert so that BinarySearch can find names. It starts with one empty
                ' slot, which the first conductor overwrites.
                Dim SubmodelNamesFound() As String = New String() {""}
                ' ProgressQuanta steps by ProgressTotal, which is 5, each time the loop passes
                ' another 5 percent of the conductors.
                Dim ProgressQuanta As Byte = 0
                Dim ProgressTotal As Byte = 5
                If Not IsNothing(Progress) Then Progress.Visible = True

                If Not IsRunning Then GoTo bailOut

                ' For each conductor, Submodel, SubmodelI and SubmodelJ are each searched for and
                ' appended when the search returns -1, then the array is re-sorted. The first
                ' conductor's Submodel fills slot 0 directly without a search.
                For I As Integer = 0 To TMMNetwork.tmmConductors.Count - 1
                    If I = 0 Then
                        SubmodelNamesFound(0) = TMMNetwork.tmmConductors(I).Submodel
                    Else
                        SNIndx = BinarySearch(TMMNetwork.tmmConductors(I).Submodel, SubmodelNamesFound)
                        If SNIndx = -1 Then
                            ReDim Preserve SubmodelNamesFound(SubmodelNamesFound.GetUpperBound(0) + 1)
                            SubmodelNamesFound(SubmodelNamesFound.GetUpperBound(0)) = TMMNetwork.tmmConductors(I).Submodel
                            QuickSort(SubmodelNamesFound, 0, SubmodelNamesFound.GetUpperBound(0))
                        End If
                    End If
                    SNIndx = BinarySearch(TMMNetwork.tmmConductors(I).SubmodelI, SubmodelNamesFound)
                    If SNIndx = -1 Then
                        ReDim Preserve SubmodelNamesFound(SubmodelNamesFound.GetUpperBound(0) + 1)
                        SubmodelNamesFound(SubmodelNamesFound.GetUpperBound(0)) = TMMNetwork.tmmConductors(I).SubmodelI
                        ' With exactly two names, one comparison and swap replaces QuickSort. For
                        ' example, {"20"} gains "10" as {"20", "10"}; "20" compares greater, so
                        ' the swap gives {"10", "20"}.
                        If UBound(SubmodelNamesFound) = 1 Then

                            If Common.CompareValues(SubmodelNamesFound(0), SubmodelNamesFound(1), ">", Common.CompareOptions.LongThenString) Then
                                SN1 = SubmodelNamesFound(0)
                                SubmodelNamesFound(0) = SubmodelNamesFound(1)
                                SubmodelNamesFound(1) = SN1
                            End If
                        Else
                            QuickSort(SubmodelNamesFound, 0, SubmodelNamesFound.GetUpperBound(0))
                        End If
                    End If
                    SNIndx = BinarySearch(TMMNetwork.tmmConductors(I).SubmodelJ, SubmodelNamesFound)
                    If SNIndx = -1 Then
                        ReDim Preserve SubmodelNamesFound(SubmodelNamesFound.GetUpperBound(0) + 1)
                        SubmodelNamesFound(SubmodelNamesFound.GetUpperBound(0)) = TMMNetwork.tmmConductors(I).SubmodelJ
                        If UBound(SubmodelNamesFound) = 1 Then

                            If Common.CompareValues(SubmodelNamesFound(0), SubmodelNamesFound(1), ">", Common.CompareOptions.LongThenString) Then
                                SN2 = SubmodelNamesFound(0)
                                SubmodelNamesFound(0) = SubmodelNamesFound(1)
                                SubmodelNamesFound(1) = SN2
                            End If
                        Else
                            QuickSort(SubmodelNamesFound, 0, SubmodelNamesFound.GetUpperBound(0))
                        End If
                    End If
                    ' This first pass maps progress onto 0 to 30 percent, so a ProgressQuanta of
                    ' 50 shows 15%. With a single conductor, I * 100 / 0 is 0/0, a NaN in floating
                    ' division, so the comparison is false and no update happens.
                    If FormOutput AndAlso I * 100 / (TMMNetwork.tmmConductors.Count - 1) > ProgressQuanta + ProgressTotal Then
                        ProgressQuanta = ProgressQuanta + ProgressTotal
                        If Not IsNothing(Progress) Then
                            Progress.Value = CInt(ProgressQuanta * 0.3)
                            Progress.Refresh()
                        End If
                        If Not IsNothing(Status) Then
                            Status.Panels(0).Text = "Storing Conductor definitions in binary file.."
                            Status.Panels(2).Text = (ProgressQuanta * 0.3).ToString & "%"
                            Status.Refresh()
                        End If
                        ' DoEvents lets queued window messages run before IsRunning is rechecked.
                        ' When IsRunning is false, the cancel is logged if LogStream exists and
                        ' control jumps to bailOut.
                        System.Windows.Forms.Application.DoEvents()
                        If Not IsRunning Then
                            If Not IsNothing(LogStream) Then LogStream.WriteLine("User Cancelled operation")
                            GoTo bailOut
                        End If
                    End If
                Next


                ' OpenOrCreate plus the seek to FS.Length below appends the conductor block after
                ' whatever the dataset writes left in FileName.
                FS = New FileStream(FileName, FileMode.OpenOrCreate)
                BW = New BinaryWriter(FS)
                Dim DataBlockType As Int16 = 8
                ' The final value 256 is the fixed character width used for the submodel names
                ' written below.
                DataBlockType = 256
                Dim tlinepositionaddress As Integer = 0

                ' CompressSubNetwork runs before the count, so the header count and the record
                ' loop both see the same conductor list.
                TMMNetwork.CompressSubNetwork(SubNetwork)

                ' Counts conductors with a non-zero CondNo: 10 conductors of which 2 have CondNo 0
                ' gives 8, written as -8.
                tlinepositionaddress = TMMNetwork.tmmConductors.Count
                For I As Integer = 0 To TMMNetwork.tmmConductors.Count - 1
                    If TMMNetwork.tmmConductors(I).CondNo = 0 Then tlinepositionaddress -= 1
                Next
                FS.Position = FS.Length
                BW.Write(CByte(11))
                ' CByte raises an overflow for more than 255 names, which sends control to
                ' OutOfHere. The per-record byte indexes below carry the same limit.
                BW.Write(CByte(SubmodelNamesFound.GetUpperBound(0) + 1))
                ' Header of the conductor block: marker 11, the number of submodel names as one
                ' byte, then the conductor count negated as an Int32. The count is taken after
                ' CompressSubNetwork and excludes records with CondNo 0, which are skipped below.
                BW.Write(-tlinepositionaddress)
                Dim SubmodelName As String
                If Not IsRunning Then GoTo bailOut
                ' Each name is padded with spaces or cut to exactly DataBlockType characters, so a
                ' 3-character name gains 253 spaces. BinaryWriter.Write(String) stores it with a
                ' length prefix ahead of the encoded characters.
                For I As Integer = 0 To SubmodelNamesFound.GetUpperBound(0)
                    SubmodelName = SubmodelNamesFound(I)
                    If SubmodelName.Length <= DataBlockType Then
                        SubmodelName = SubmodelName + Space(DataBlockType - SubmodelName.Length)
                    Else
                        SubmodelName = SubmodelName.Substring(0, DataBlockType)
                    End If
                    BW.Write(CStr(SubmodelName))
                Next

                ProgressQuanta = 0
                ProgressTotal = 5
                If Not IsRunning Then GoTo bailOut
                ' Each record is 15 bytes: a byte index and an Int32 for the conductor's Submodel
                ' and CondNo, then the same pair for SubmodelI with NodeI and for SubmodelJ with
                ' NodeJ. Indexes are positions in the sorted names written above, so a reader must
                ' keep that order. Records with CondNo 0 are skipped, matching the header count.
                For I As Integer = 0 To TMMNetwork.tmmConductors.Count - 1
                    If Not TMMNetwork.tmmConductors(I).CondNo = 0 Then
                        BW.Write(CByte(Common.BinarySearch(TMMNetwork.tmmConductors(I).Submodel, SubmodelNamesFound)))
                        BW.Write(CInt(TMMNetwork.tmmConductors(I).CondNo))
                        If TMMNetwork.tmmConductors(I).CondNo = 0 Then Debugger.Break()
                        BW.Write(CByte(Common.BinarySearch(TMMNetwork.tmmConductors(I).SubmodelI, SubmodelNamesFound)))
                        BW.Write(CInt(TMMNetwork.tmmConductors(I).NodeI))
                        BW.Write(CByte(Common.BinarySearch(TMMNetwork.tmmConductors(I).SubmodelJ, SubmodelNamesFound)))
                        BW.Write(CInt(TMMNetwork.tmmConductors(I).NodeJ))
                    End If
                    ' The second pass maps progress onto 30 to 100 percent, so a ProgressQuanta of
                    ' 50 shows 65%.
                    If FormOutput AndAlso I * 100 / (TMMNetwork.tmmConductors.Count - 1) > ProgressQuanta + ProgressTotal Then
                        ProgressQuanta = ProgressQuanta + ProgressTotal
                        If Not IsNothing(Progress) Then
                            Progress.Value = CInt(30 + ProgressQuanta * 0.7)
                            Progress.Refresh()
                        End If
                        If Not IsNothing(Status) Then
                            Status.Panels(0).Text = "Storing Conductor definitions in binary file.."
                            Status.Panels(2).Text = (30 + ProgressQuanta * 0.7).ToString & "%"
                            Status.Refresh()
                        End If
                        System.Windows.Forms.Application.DoEvents()
                        If Not IsRunning Then
                            If Not IsNothing(LogStream) Then LogStream.WriteLine("User Cancelled operation")
                            GoTo bailOut
                        End If
                    End If
                Next
' Shared exit for completion and cancellation; Exit Sub keeps the normal path from falling into
' the error handler below.
bailOut:
                If Not IsNothing(Progress) Then Progress.Visible = False
                If Not IsNothing(BW) Then BW.Close()
                If Not IsNothing(FS) Then FS.Close()
                Exit Sub
OutOfHere:
                MsgBox("Error in MakeBinaryHeatmap function:" & vbCrLf & Err.Description)
                If Debugger.IsAttached Then Stop
                If Not IsNothing(Progress) Then Progress.Visible = False
                If Not IsNothing(BW) Then BW.Close()
                If Not IsNothing(FS) Then FS.Close()
            End Sub
            ''' <summary>
            ''' Reads a file back by offset, recognising each block by its first byte. The order
            ''' checked is 0 for Temps, 1 for Heats, 2 for Conds, 12 for Caps, then 11 or 16 for the
            ''' network. A missing block is skipped; for a file without a heat block, the byte after
            ''' the temperatures is 2 and Conds load from there. With no error handler, a missing
            ''' file or a read failure surfaces to the caller.
            ''' </summary>
            Sub LoadBHFData(ByVal CoverFilename As String, Optional ByVal IsGroup As Boolean = True)
                Dim datas As New tarpDataSetCollection.tarpDataSet
                Dim StartPosition As Integer
                Dim FS As FileStream
                Dim SC As New Common.FSO2

                Dim HMObject As tarpDataSetCollection.tarpDataSet
                If Not IsNothing(CoverLogStream) Then
                    CoverLogStream.WriteLine("Loading BHF Data in function")
                    CoverLogStream.Flush()
                End If


                ' An existing Temps object is reused; a new one is made only when the member is
                ' Nothing, and the same holds for Heats, Conds and Caps.
                If IsNothing(Temps) Then Temps = New tarpDataSetCollection.tarpDataSet
                Temps.SheetName = "Temp"
                HMObject = Temps


                StartPosition = 0
                ' This stream only peeks the marker byte and is closed before the dataset reads
                ' the file itself. ReadByte returns -1 at end of file, which matches no marker, so
                ' reading past the last block loads nothing more.
                FS = New FileStream(CoverFilename, FileMode.Open, FileAccess.Read)
                FS.Position = StartPosition
                If FS.ReadByte = CByte(0) Then
                    FS.Close()
                    HMObject.ReadDataFromBINFile(CoverFilename, StartPosition, False, Nothing, Nothing)
                    HMObject.SheetName = "Temp"
                    HMObject.SourceParameter = "T"
                    ' StartPosition moves past a block only when it has at least one node.
                    ' Otherwise the next marker is read at the same offset.
                    If HMObject.NoNodes > 0 Then
                        ' The offset advances by the value ReadHeaderFromBINFile returns for the
                        ' block at StartPosition.
                        StartPosition = StartPosition + HMObject.ReadHeaderFromBINFile(CoverFilename, StartPosition, True)
                    End If

                Else
                    FS.Close()
                End If
                HMObject = Nothing

                If Not IsNothing(CoverLogStream) Then
                    CoverLogStream.WriteLine("LoadBHFData: Loaded Temps")
                    CoverLogStream.Flush()
                End If

                If IsNothing(Heats) Then Heats = New tarpDataSetCollection.tarpDataSet
                Heats.SheetName = "Heat"
                HMObject = Heats
                FS = New FileStream(CoverFilename, FileMode.Open, FileAccess.Read)
                FS.Position = StartPosition
                If FS.ReadByte = CByte(1) Then
                    FS.Close()
                    HMObject.ReadDataFromBINFile(CoverFilename, StartPosition, False, Nothing, Nothing)
                    HMObject.SheetName = "Heat"
                    HMObject.SourceParameter = "Q"
                    If HMObject.NoNodes > 0 Then
                        StartPosition = StartPosition + HMObject.ReadHeaderFromBINFile(CoverFilename, StartPosition, True)
                    End If
                Else
                    FS.Close()
                End If
                HMObject = Nothing

                If Not IsNothing(CoverLogStream) Then
                    CoverLogStream.WriteLine("LoadBHFData: Loaded Heats")
                    CoverLogStream.Flush()
                End If

                If IsNothing(Conds) Then Conds = New tarpDataSetCollection.tarpDataSet
                ' "Conds" is set before the marker check and becomes "Cond" only when a
                ' conductance block is actually read.
                Conds.SheetName = "Conds"
                HMObject = Conds
                FS = New FileStream(CoverFilename, FileMode.Open, FileAccess.Read)
                FS.Position = StartPosition
                If FS.ReadByte = CByte(2) Then
                    FS.Close()
                    HMObject.ReadDataFromBINFile(CoverFilename, StartPosition, False, Nothing, Nothing)
                    HMObject.SheetName = "Cond"
                    HMObject.SourceParameter = "G"
                    If HMObject.NoNodes > 0 Then
                        StartPosition = StartPosition + HMObject.ReadHeaderFromBINFile(CoverFilename, StartPosition, True)
                    End If
                Else
                    FS.Close()
                End If
                HMObject = Nothing


                If Not IsNothing(CoverLogStream) Then
                    CoverLogStream.WriteLine("LoadBHFData: Loaded Conds")
                    CoverLogStream.Flush()
                End If


                If IsNothing(Caps) Then Caps = New tarpDataSetCollection.tarpDataSet
                Caps.SheetName = "Cap"
                HMObject = Caps

                FS = New FileStream(CoverFilename, FileMode.Open, FileAccess.Read)
                FS.Position = StartPosition
                ' Marker 12 selects a capacitance block, loaded with parameter "C".
                If FS.ReadByte = CByte(12) Then
                    FS.Close()
                    HMObject.ReadDataFromBINFile(CoverFilename, StartPosition, False, Nothing, Nothing)
                    HMObject.SheetName = "Cap"
                    HMObject.SourceParameter = "C"
                    If HMObject.NoNodes > 0 Then
                        StartPosition = StartPosition + HMObject.ReadHeaderFromBINFile(CoverFilename, StartPosition, True)
                    End If
                Else
                    FS.Close()
                End If
                HMObject = Nothing
                If Not IsNothing(CoverLogStream) Then
                    CoverLogStream.WriteLine("LoadBHFData: Loaded Caps")
                    CoverLogStream.Flush()
                End If

                FS = New FileStream(CoverFilename, FileMode.Open, FileAccess.Read)
                FS.Position = StartPosition
                Dim BlockType As Integer = FS.ReadByte
                ' 11 is the marker MakeBinaryHeatmap writes before its conductor block; 16 is also
                ' accepted. When neither is found, TMMNetwork is set to Nothing, so later users of
                ' it must check for Nothing.
                If BlockType = CByte(11) Or BlockType = CByte(16) Then
                    FS.Close()
                    ' IsRunning is True during ReadFromBinaryFile and is reset to False afterward,
                    ' whatever value it held before the call.
                    IsRunning = True
                    ' TMMNetwork is created here when missing, because this method has no error
                    ' handler.
                    If IsNothing(TMMNetwork) Then TMMNetwork = New ThermalModel
                    TMMNetwork.ReadFromBinaryFile(CoverFilename, StartPosition, False, Nothing, Nothing)
                    IsRunning = False
                Else
                    TMMNetwork = Nothing
                    FS.Close()
                End If
                If Not IsNothing(CoverLogStream) Then
                    CoverLogStream.WriteLine("LoadBHFData: Loaded Network")
                    CoverLogStream.Flush()
                End If
            End Sub
        End Class

    End Class

End Class
