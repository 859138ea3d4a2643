' Computes radiative backloads and sink temperatures for a set of backload nodes. It first expands
' group names into member nodes. It then scans the Radk file for conductors that touch those nodes
' and reads a temperature CSV for the temperature of each conductor's other end, at the
' steady-state step and at each step of the last cycle. Each chosen conductor adds
' StefanBoltzman·G·T^4 to its node's backload and adds G to the node's conductance sum, and
' optional heat-rate files add heat. The total is then turned into a sink temperature, which may
' be adjusted for degraded emissivity. The sorted BLNodeList gives the row index shared by
' CondSums, BLValueList and SinkValueList.
Imports System
Imports System.IO
Imports System.Math
Imports System.Runtime.InteropServices
Imports System.Windows.Forms
Imports ToCVR.Common
Imports ToCVR.ThermalModel
Imports tarpDerivedClass
Partial Public Class tarpSession
    Inherits Control

    Partial Public Class tarpBackloadCollection
        Inherits System.Collections.CollectionBase

        Partial Public Class tarpBackload
            Public Sub Calculate(Optional ByRef FormOutput As Boolean = False, Optional ByRef Status As StatusBar = Nothing, Optional ByRef Progress As ProgressBar = Nothing)
                'Calculate the interpolated temperature data for the backload model nodes
                'calculate the conductors
                Dim conNum As Integer
                Dim FSO As New FSO2
                Dim tmpString As String
                Dim i As Integer
                Dim datasetIndex As Integer

                Dim fileSize As Single
                Dim TotalRead As Single
                Dim CurrentProgress As Integer
                Dim Increment As Integer

                Dim TempValidationStream As StreamWriterPlus
                Dim tmpStringPlus As Int64
                Dim Found As Boolean

                Dim i1 As Integer
                Dim i2 As Integer
                Dim Index1 As Integer
                Dim Index2 As Integer

                Dim TotalWords As Integer

                Dim r1 As String
                Dim r2 As String

                Dim ref As String
                Dim NodeName1 As String

                ' The storage preference is saved and set to 0 for this run. Every exit path,
                ' including the early Exit Sub returns, ProcExit and ProcErr, puts the saved value
                ' back.
                Dim prevOptimizeDataStorage As Byte = tarpPreference.OptimizeDataStorage
                tarpPreference.OptimizeDataStorage = 0
                On Error GoTo ProcErr

                FSO.CheckAlternateDirectories = True
                If IsNothing(tarpSession.SessionFilename) OrElse tarpSession.SessionFilename = "" Then
                Else
                    ' When the session has a file name, its folder becomes the one alternate
                    ' directory FSO searches, so relative data file names can resolve against the
                    ' session's location.
                    ReDim FSO.AlternateDirectories(0)
                    FSO.AlternateDirectories(0) = FSO.GetParentFolderName(tarpSession.SessionFilename)
                End If

                ' Slot 0 is never filled, and names are stored from index 1. TotalWords is always
                ' one past the last filled slot, and the extra 100 entries leave room to grow
                ' before a resize.
                ReDim DereferencedBLNodes(BLNodes.GetUpperBound(0) + 100)
                TotalWords = 1

                'expand group names into their member nodes
                For i1 = 1 To BLNodes.GetUpperBound(0)
                    NodeName1 = BLNodes(i1)
                    Found = False
                    'make a list of nodes
                    For Index1 = 0 To tarpGroups.Count - 1
                        ' A node name matches a group if it equals the group name or appears as
                        ' one colon-separated segment of the full group name: in the middle, as
                        ' the last segment or as the first. For example, "B" matches "A:B:C"
                        ' through ":B:".
                        If NodeName1 = tarpGroups(Index1).GroupName _
                                Or tarpGroups(Index1).FullGroupName.IndexOf(":" & NodeName1 & ":") <> -1 _
                                Or tarpGroups(Index1).FullGroupName Like "*:" & NodeName1 _
                                Or tarpGroups(Index1).FullGroupName Like NodeName1 & ":*" _
                           Then
                            Found = True
                            For Index2 = 1 To tarpGroups(Index1).NodesInGroup.GetUpperBound(0)
                                ref = tarpGroups(Index1).NodesInGroup(Index2)

                                ' This is a linear duplicate check over the names collected so
                                ' far. If nothing matches, the For loop leaves i2 at TotalWords +
                                ' 1, which is the signal to append the name.
                                For i2 = 1 To TotalWords
                                    If ref = DereferencedBLNodes(i2) Then
                                        Exit For
                                    End If
                                Next
                                If i2 = TotalWords + 1 Then
                                    DereferencedBLNodes(TotalWords) = ref
                                    TotalWords = TotalWords + 1
                                    If TotalWords > DereferencedBLNodes.GetUpperBound(0) Then
                                        ReDim Preserve DereferencedBLNodes(TotalWords + 100)
                                    End If
                                End If
                            Next
                        End If
                    Next
                    ' A name that matches no group is taken to be a node itself and is added once,
                    ' with the same duplicate check.
                    If Not Found Then
                        For i2 = 1 To TotalWords
                            If NodeName1 = DereferencedBLNodes(i2) Then
                                Exit For
                            End If
                        Next
                        If i2 = TotalWords + 1 Then
                            DereferencedBLNodes(TotalWords) = NodeName1
                            TotalWords = TotalWords + 1
                            If TotalWords > DereferencedBLNodes.GetUpperBound(0) Then
                                ReDim Preserve DereferencedBLNodes(TotalWords + 100)
                            End If
                        End If
                    End If
                Next
                ' After trimming, the upper bound equals the number of distinct node names, and
                ' slot 0 is still empty. For example, three distinct names leave TotalWords at 4,
                ' so the upper bound is 3.
                ReDim Preserve DereferencedBLNodes(TotalWords - 1)

                TempDataSet = New tarpDataSetCollection.tarpDataSet
                Heat1DataSet = New tarpDataSetCollection.tarpDataSet
                Heat2DataSet = New tarpDataSetCollection.tarpDataSet
                TMM = New ThermalModel

                If FormOutput Then
                    If Not IsNothing(Progress) Then
                        Progress.Visible = True
                    End If
                    If Not IsNothing(Status) Then
                        Status.Panels(0).Text = "Getting data for " & SheetName & ":Radk File"
                        Status.Panels(2).Text = "0%"
                        Status.Refresh()
                    End If
                End If

                'Setup the TMM for the backload nodes

                'Open phase
                If Not FSO.FileExists(RadkFilename) Then
                    MsgBox("Radk File: " & RadkFilename & " not found")
                    tarpPreference.OptimizeDataStorage = prevOptimizeDataStorage
                    Exit Sub
                End If
                If Not FSO.FileExists(TempFilename) Then
                    MsgBox("Temperature File: " & TempFilename & " not found")
                    tarpPreference.OptimizeDataStorage = prevOptimizeDataStorage
                    Exit Sub
                End If

                If Not IsNothing(ValidationFilename) AndAlso ValidationFilename.Trim <> "" Then
                    TempValidationStream = tarpSession.OpenStreamWriter(ValidationFilename, True, True, True)
                    If IsNothing(TempValidationStream) Then
                        MsgBox("Error creating TextStream for creating Backloads:" & vbCrLf & ValidationFilename & vbCrLf & "Attempting to continue")
                    End If
                End If

                ' These arrays are zero-based and sized to the distinct node count. The entries
                ' are copied down one slot and then sorted, so row k of CondSums, BLHeats,
                ' BLValueList and SinkValueList refers to BLNodeList(k) after the sort.
                ' BinarySearch needs that sorted order.
                ReDim BLNodeList(DereferencedBLNodes.GetUpperBound(0) - 1)
                ReDim CondSums(DereferencedBLNodes.GetUpperBound(0) - 1)
                ReDim BLHeats(DereferencedBLNodes.GetUpperBound(0) - 1)
                For i1 = 1 To DereferencedBLNodes.GetUpperBound(0)
                    BLNodeList(i1 - 1) = DereferencedBLNodes(i1)
                Next
                'don't show what is happening for this sort, because the form has not yet been initialized
                QuickSort(BLNodeList, 0, BLNodeList.GetUpperBound(0), True, Common.CompareOptions.LongThenString, "Backload.Calculate")
                ' just do a linear search on DereferencedBLNodes, because they are unsorted


                Dim ThermalFile As StreamReaderPlus
                ThermalFile = tarpSession.OpenStreamReader(RadkFilename, True, True, True)
                If IsNothing(ThermalFile) Then
                    MsgBox("Error creating TextStream for creating Backloads:" & vbCrLf & RadkFilename)
                    tarpPreference.OptimizeDataStorage = prevOptimizeDataStorage
                    Exit Sub
                End If
                ' Progress is measured as characters read against the file's size in bytes,
                ' counting two extra per line for the line ending, and is reported in 5 percent
                ' steps.
                fileSize = FSO.GetFile(ThermalFile.Filename).Size
                TotalRead = 0
                CurrentProgress = 0
                Increment = 5
                Do
                    tmpString = ThermalFile.ReadLine
                    If IsNothing(tmpString) Then Exit Do
                    TotalRead = TotalRead + tmpString.Length + 2
                    ' Text from the first $ on is cut as a comment.
                    If tmpString.IndexOf("$") <> -1 Then
                        tmpString = tmpString.Substring(0, tmpString.IndexOf("$"))
                    End If
                    ' Blank lines and lines starting with C or c are comment lines.
                    If tmpString.Trim = "" OrElse tmpString.Substring(0, 1).ToUpper = "C" Then
                    Else
                        ' Only lines with exactly three commas are parsed as conductor records.
                        ' Any other non-comment line is skipped.
                        If Common.SubstringCount(tmpString, ",") = 3 Then
                            TMM.GetConductor(tmpString, ThermalFile, "", "")
                            'this allows both the side and submodel to be defined in either i or j
                            'Choose the specification with length>0 from both i and j
                            'If both are defined, use the i specification
                            Found = False
                            ' The conductor just parsed is the last one in tmmConductors. A
                            ' trailing "." is removed from each submodel name so that "SUB." and
                            ' node 12 build the key "SUB.12", the same form used in BLNodeList.
                            With TMM.tmmConductors(TMM.tmmConductors.Count - 1)
                                If .SubmodelI.Length > 0 AndAlso .SubmodelI.Substring(.SubmodelI.Length - 1) = "." Then
                                    .SubmodelI = .SubmodelI.Substring(0, .SubmodelI.Length - 1)
                                End If
                                If .SubmodelJ.Length > 0 AndAlso .SubmodelJ.Substring(.SubmodelJ.Length - 1) = "." Then
                                    .SubmodelJ = .SubmodelJ.Substring(0, .SubmodelJ.Length - 1)
                                End If
                                If .SubmodelI.Trim <> "" Then
                                    ref = .SubmodelI & "." & .NodeI.ToString

                                    If BinarySearch(ref, BLNodeList, 0, -1, 0) <> -1 Then
                                        Found = True
                                    End If
                                Else
                                    If BinarySearch(.NodeI, BLNodeList, 0, -1, 0) <> -1 Then
                                        Found = True
                                    End If
                                End If
                                If Not Found Then
                                    If .SubmodelJ.Trim <> "" Then
                                        ref = .SubmodelJ & "." & .NodeJ.ToString

                                        If BinarySearch(ref, BLNodeList, 0, -1, 0) <> -1 Then
                                            Found = True
                                        End If
                                    Else
                                        If BinarySearch(.NodeJ, BLNodeList, 0, -1, 0) <> -1 Then
                                            Found = True
                                        End If
                                    End If
                                End If
                            End With
                            ' A conductor with neither end among the backload nodes is dropped at
                            ' once, so tmmConductors ends up holding only conductors that touch a
                            ' backload node.
                            If Not Found Then
                                TMM.tmmConductors.RemoveAt(TMM.tmmConductors.Count - 1)
                            End If
                        End If
                    End If
                    If FormOutput Then
                        If TotalRead / fileSize * 100 > CurrentProgress + Increment Then
                            CurrentProgress = CurrentProgress + Increment
                            If Not IsNothing(Progress) Then
                                Progress.Value = CurrentProgress
                                Progress.Refresh()
                            End If
                            ' DoEvents lets pending UI events run. If IsRunning is false
                            ' afterwards, the scan stops and leaves through ProcExit.
                            Application.DoEvents()
                            If Not IsNothing(Status) Then Status.Panels(2).Text = CurrentProgress.ToString & "%"
                            If Not IsRunning Then
                                If Not IsNothing(LogStream) Then
                                    LogStream.WriteLine("User Cancelled operation")
                                End If
                                GoTo ProcExit
                            End If
                        End If
                    End If
                Loop
                ThermalFile.Close()

                With TempDataSet
                    .SheetName = SheetName & ":Temp"
                    .SourceFile = TempFilename
                    .SourceFormat = TempFormat
                    .SourceParameter = "T"
                    .GetCSVData(tarpDataSetCollection.tarpDataSet.ValidData.AllData, FormOutput, Status, Progress, True, "")
                    ' TempIndexList starts as 0, 1, 2 and so on and is sorted together with
                    ' TempNodeList, so each sorted name keeps its original column position in the
                    ' data set.
                    ReDim TempIndexList(.NoNodes - 1)
                    ReDim TempNodeList(.NoNodes - 1)
                    For i = 0 To .NoNodes - 1
                        TempNodeList(i) = .NodeList(i)
                        TempIndexList(i) = i
                    Next
                    QuickSort(TempNodeList, 0, .NoNodes - 1, True, 0, TempIndexList, Nothing, Nothing, Nothing, -1, False, "tarpBackload.Calculate")
                    ' The search walks backward from the last time step. If the last step is not
                    ' numeric, it becomes the steady-state index and no cycle is set. Otherwise
                    ' the cycle ends at the last step, and it starts at the first step whose time
                    ' is lower than the step before it. For steps SS, 0, 10, 20, 0, 10, 20, the
                    ' cycle is 4 to 6 and the steady-state index is 0. The search then keeps going
                    ' back until it finds an SS or INITIAL step.
                    If SSIndex = -1 And (LastCycleStart = -1 Or LastCycleEnd = -1) Then
                        SSIndex = -1
                        LastCycleStart = -1
                        LastCycleEnd = -1
                        ' Names written without a leading dot inside this With block are the
                        ' backload's own SSIndex, LastCycleStart and LastCycleEnd, not the data
                        ' set's fields. The selection below reads the data set's fields of the
                        ' same names.
                        For i = .NoTimesteps - 1 To 0 Step -1
                            If LastCycleEnd = -1 Then
                                If IsNumericPlus(.TimeSteps(i)) Then
                                    'we are searching for the start of the last cycle
                                    LastCycleEnd = i
                                Else
                                    LastCycleEnd = -1
                                    LastCycleStart = -1
                                    SSIndex = i
                                    Exit For
                                End If
                            Else
                                If LastCycleStart = -1 AndAlso IsNumericPlus(.TimeSteps(i)) Then
                                    If i > 0 AndAlso IsNumericPlus(.TimeSteps(i - 1)) Then
                                        If CSng(.TimeSteps(i)) < CSng(.TimeSteps(i - 1)) Then
                                            LastCycleStart = i
                                        End If
                                    Else
                                        If i = 0 And IsNumericPlus(.TimeSteps(i)) Then
                                            LastCycleStart = i
                                            SSIndex = -1
                                        End If
                                    End If
                                ElseIf .TimeSteps(i).ToUpper = "SS" Then
                                    If LastCycleStart = -1 And LastCycleEnd <> -1 Then
                                        ' When an SS step comes directly before the numeric run,
                                        ' the cycle starts at the step after it. An INITIAL step
                                        ' is instead included as the cycle's first step.
                                        LastCycleStart = i + 1
                                    End If
                                    SSIndex = i
                                    Exit For
                                ElseIf .TimeSteps(i).ToUpper = "INITIAL" Then
                                    If LastCycleStart = -1 And LastCycleEnd <> -1 Then
                                        LastCycleStart = i
                                    End If
                                    Exit For
                                Else
                                    'do nothing
                                End If
                            End If
                        Next
                    End If
                End With

                With TempDataSet
                    ' These flags mark each time step that is kept: the steady-state step and
                    ' every step from the data set's LastCycleStart to its LastCycleEnd.
                    ReDim .OutputTimeSteps(.NoTimesteps - 1)
                    .NoOutputTimeSteps = 0
                    For i = 0 To .NoTimesteps - 1
                        .OutputTimeSteps(i) = False
                        If i = .SSIndex Then
                            .OutputTimeSteps(i) = True
                            .NoOutputTimeSteps += 1
                        End If
                        If i >= .LastCycleStart And i <= .LastCycleEnd Then
                            .OutputTimeSteps(i) = True
                            .NoOutputTimeSteps += 1
                        End If
                    Next
                End With

                'calculate the interpolated heat data for the backload model nodes
                If FSO.FileExists(HeatRateFilename1) Then
                    With Heat1DataSet
                        .SheetName = SheetName & ":Heat1"
                        .SourceFile = HeatRateFilename1
                        .SourceFormat = HeatRateFormat1
                        .SourceParameter = "Q"
                        .GetCSVData(tarpDataSetCollection.tarpDataSet.ValidData.AllData, FormOutput, Status, Progress, True, "")
                        ' For SINDA/G data, everything up to and including the first "." is
                        ' removed from heat node names, so "SUB.12" becomes "12". A name with no
                        ' "." is left unchanged because IndexOf returns -1.
                        If TempFormat = "SINDA/G" Then
                            'remove the submodel names from the nodelist
                            For i = 0 To Heat1DataSet.NoNodes - 1
                                Heat1DataSet.NodeList(i) = Heat1DataSet.NodeList(i).Substring(Heat1DataSet.NodeList(i).IndexOf(".") + 1)
                            Next
                        End If
                    End With
                End If

                If FSO.FileExists(HeatRateFilename2) Then
                    With Heat2DataSet
                        .SheetName = SheetName & ":Heat2"
                        .SourceFile = HeatRateFilename2
                        .SourceFormat = HeatRateFormat2
                        .SourceParameter = "Q"
                        .GetCSVData(tarpDataSetCollection.tarpDataSet.ValidData.AllData, FormOutput, Status, Progress, True, "")
                        If TempFormat = "SINDA/G" Then
                            'remove the submodel names from the nodelist
                            For i = 0 To Heat2DataSet.NoNodes - 1
                                Heat2DataSet.NodeList(i) = Heat2DataSet.NodeList(i).Substring(Heat2DataSet.NodeList(i).IndexOf(".") + 1)
                            Next
                        End If

                    End With

                End If

                ' Each row gets one column per time step. Only the first columns, one per kept
                ' step, are filled, and the array is trimmed to that count after the conductor
                ' loop.
                ReDim BLValueList(DereferencedBLNodes.GetUpperBound(0) - 1, TempDataSet.NoTimesteps - 1)
                If FormOutput Then
                    CurrentProgress = 0
                    Increment = 5
                    If Not IsNothing(Status) Then Status.Panels(0).Text = "Calculating " & SheetName & ":Loads/Sinks"
                    If Not IsNothing(Progress) Then Progress.Visible = True
                End If
                If Not IsNothing(TempValidationStream) Then
                    ' The validation header has a T(n),BL(n) pair for each kept step, where n is
                    ' the one-based time step number.
                    tmpString = "Node i,Node j,Cond"
                    For datasetIndex = 0 To TempDataSet.NoTimesteps - 1
                        If datasetIndex = TempDataSet.SSIndex Or (datasetIndex >= TempDataSet.LastCycleStart And datasetIndex <= TempDataSet.LastCycleEnd) Then
                            tmpString = tmpString & ",T(" & (datasetIndex + 1).ToString & "),BL(" & (datasetIndex + 1).ToString & ")"
                        Else
                            'skip it
                        End If
                    Next
                    TempValidationStream.WriteLine(tmpString)
                End If

                For conNum = 0 To TMM.tmmConductors.Count - 1
                    With TMM.tmmConductors(conNum)
                        ' Each end is named by its own submodel, as the filter above named it; an
                        ' end without one uses its bare node number.
                        If .SubmodelI = "" Then
                            r1 = .NodeI
                        Else
                            r1 = .SubmodelI & "." & .NodeI
                        End If
                        If .SubmodelJ = "" Then
                            r2 = .NodeJ
                        Else
                            r2 = .SubmodelJ & "." & .NodeJ
                        End If
                        ' Index1 and Index2 are each end's row in the sorted BLNodeList, or -1
                        ' when that end is not a backload node.
                        Index1 = BinarySearch(r1, BLNodeList, 0, -1, 0)
                        Index2 = BinarySearch(r2, BLNodeList, 0, -1, 0)
                        If Index1 = -1 And Index2 = -1 Then
                            Stop
                        End If

                        'this is not going to cut the mustard
                        'this wpuld require a separate backload for each node anyway
                        'better to have it really conservative (do the backload for each entity)
                        'VERY CAREFUL
                        'if application is specified, choose the node that has the backload!
                        Dim cal1 As Boolean = False
                        Dim cal2 As Boolean = False

                        ' With IgnoreSelfView set, a conductor between two backload nodes adds
                        ' nothing, and one with a single backload end loads only that end. Without
                        ' it, each end that is a backload node receives a load from the other end.
                        If IgnoreSelfView And Index1 <> -1 And Index2 <> -1 Then
                            'Neigher node calculates a backload on the other
                        ElseIf IgnoreSelfView And Index1 <> -1 And Index2 = -1 Then
                            'calculate a background to node 1 from node 2
                            cal1 = True
                        ElseIf IgnoreSelfView And Index1 = -1 And Index2 <> -1 Then
                            'calculate a background to node 2 from node 1
                            cal2 = True
                        ElseIf Not IgnoreSelfView And (Index1 <> -1 Or Index2 <> -1) Then
                            If Index1 <> -1 Then
                                'calculate a backload on node 1
                                cal1 = True
                            End If
                            If Index2 <> -1 Then
                                'calculate a backload on node 2
                                cal2 = True
                            End If
                        End If


                        If cal1 Then
                            ' A numeric expression is converted directly. Any other expression
                            ' goes through CType with errors suppressed, so a failed conversion
                            ' shows a message and the run continues with whatever CondValue held
                            ' before.
                            If Common.IsNumericPlus(.CondExpression) Then
                                .CondValue = CSng(.CondExpression)
                            Else
                                On Error Resume Next
                                .CondValue = CType(.CondExpression, Single)
                                If Err.Number Then
                                    MsgBox("Error evaluating expression " & .CondExpression)
                                    Err.Clear()
                                End If
                                On Error GoTo ProcErr
                            End If
                            ' CondSums gets the total conductance to the node, which later divides
                            ' the summed load. Each kept step adds StefanBoltzman × G × (T_other +
                            ' TempOffset)^4. For example, G = 0.1 with an absolute temperature of
                            ' 300 adds StefanBoltzman × 8.1e8.
                            CondSums(Index1) = CondSums(Index1) + .CondValue
                            tmpString = r1 & "," & r2 & "," & .CondValue
                            tmpStringPlus = 0
                            ' tmpStringPlus counts the kept steps and serves as the column index
                            ' into BLValueList, so column k is the k-th kept time step.
                            For datasetIndex = 0 To TempDataSet.NoTimesteps - 1
                                i = TempDataSet.GetNodeIndex(r2)
                                If i = -1 Then Stop
                                If datasetIndex = TempDataSet.SSIndex Or (datasetIndex >= TempDataSet.LastCycleStart And datasetIndex <= TempDataSet.LastCycleEnd) Then
                                    BLValueList(Index1, CInt(tmpStringPlus)) = CSng(BLValueList(Index1, CInt(tmpStringPlus)) + StefanBoltzman * .CondValue * (TempDataSet.GetDataPoint(i, datasetIndex) + TempOffset) ^ 4)
                                    tmpString = tmpString & "," & TempDataSet.GetDataPoint(i, datasetIndex).ToString & "," & Format(StefanBoltzman * .CondValue * (TempDataSet.GetDataPoint(i, datasetIndex) + TempOffset) ^ 4, "0.0000E+00")
                                    tmpStringPlus = tmpStringPlus + 1
                                Else
                                    'skip it '
                                End If
                            Next
                            If Not IsNothing(TempValidationStream) Then
                                TempValidationStream.WriteLine(tmpString)
                            End If
                        End If

                        If cal2 Then
                            ' When both ends are loaded, CondValue was already evaluated for the
                            ' first end and is reused here.
                            If Not cal1 Then
                                If Common.IsNumericPlus(.CondExpression) Then
                                    .CondValue = CSng(.CondExpression)
                                Else
                                    On Error Resume Next
                                    .CondValue = CType(.CondExpression, Single)
                                    If Err.Number Then
                                        MsgBox("Error evaluating expression " & .CondExpression)
                                        Err.Clear()
                                    End If
                                    On Error GoTo ProcErr
                                End If
                            End If
                            CondSums(Index2) = CondSums(Index2) + .CondValue
                            tmpString = r2 & "," & r1 & "," & .CondValue
                            tmpStringPlus = 0
                            For datasetIndex = 0 To TempDataSet.NoTimesteps - 1
                                i = TempDataSet.GetNodeIndex(r1)
                                If i = -1 Then Stop
                                If datasetIndex = TempDataSet.SSIndex Or (datasetIndex >= TempDataSet.LastCycleStart And datasetIndex <= TempDataSet.LastCycleEnd) Then
                                    BLValueList(Index2, CInt(tmpStringPlus)) = CSng(BLValueList(Index2, CInt(tmpStringPlus)) + StefanBoltzman * .CondValue * (TempDataSet.GetDataPoint(i, datasetIndex) + TempOffset) ^ 4)
                                    tmpString = tmpString & "," & TempDataSet.GetDataPoint(i, datasetIndex).ToString & "," & Format(StefanBoltzman * .CondValue * (TempDataSet.GetDataPoint(i, datasetIndex) + TempOffset) ^ 4, "0.0000E+00")
                                    tmpStringPlus = tmpStringPlus + 1
                                Else
                                    'skip it '
                                End If
                            Next
                            If Not IsNothing(TempValidationStream) Then
                                TempValidationStream.WriteLine(tmpString)
                            End If
                        End If
                    End With

                    If FormOutput Then
                        ' Progress is the conductor index as a percentage of the last index, and
                        ' is again reported in 5 percent steps with a chance to cancel.
                        If conNum * 100 / (TMM.tmmConductors.Count - 1) > CurrentProgress + Increment Then
                            CurrentProgress = CurrentProgress + Increment
                            If Not IsNothing(Progress) Then
                                Progress.Value = CurrentProgress
                                Progress.Refresh()
                            End If
                            If Not IsNothing(Status) Then Status.Panels(2).Text = CurrentProgress.ToString & "%"
                            Application.DoEvents()
                            If Not IsRunning Then
                                If Not IsNothing(LogStream) Then
                                    LogStream.WriteLine("User Cancelled operation")
                                End If
                                GoTo ProcExit
                            End If
                        End If
                    End If
                Next

                ' tmpStringPlus now holds the number of kept steps counted by the last column
                ' loop. ReDim Preserve can only resize the last dimension, which is the one
                ' trimmed here. SinkValueList starts as a copy of the radiative backload.
                ReDim SinkValueList(BLNodeList.GetUpperBound(0), CInt(tmpStringPlus - 1))
                ReDim Preserve BLValueList(BLNodeList.GetUpperBound(0), CInt(tmpStringPlus - 1))
                For i1 = 0 To BLNodeList.GetUpperBound(0)
                    For i2 = 0 To CInt(tmpStringPlus - 1)
                        SinkValueList(i1, i2) = BLValueList(i1, i2)
                    Next
                Next

                'calculate the interpolated heat data for the backload model nodes
                If FSO.FileExists(HeatRateFilename1) Then
                    ' Each heat node that is also a backload node adds its heat to that node's
                    ' row, one kept column at a time. Index2 is the node's row within the heat
                    ' data set itself.
                    For i1 = 0 To Heat1DataSet.NoNodes - 1
                        tmpStringPlus = 0
                        Index1 = BinarySearch(Heat1DataSet.NodeList(i1), BLNodeList, 0, -1, 0)
                        Index2 = Heat1DataSet.GetNodeIndex(Heat1DataSet.NodeList(i1))
                        If Index1 = -1 Then
                        Else
                            For datasetIndex = 0 To TempDataSet.NoTimesteps - 1
                                If datasetIndex = TempDataSet.SSIndex Or (datasetIndex >= TempDataSet.LastCycleStart And datasetIndex <= TempDataSet.LastCycleEnd) Then
                                    ' An SS step takes the heat set's own steady-state value. Any
                                    ' other kept step converts its time label to a number and
                                    ' interpolates the heat at that time. The last argument is
                                    ' True for the first heat set and False for the second.
                                    If TempDataSet.TimeSteps(datasetIndex) = "SS" Then
                                        SinkValueList(Index1, CInt(tmpStringPlus)) = SinkValueList(Index1, CInt(tmpStringPlus)) + Heat1DataSet.GetDataPoint(Index2, Heat1DataSet.SSIndex)
                                    Else
                                        If TempDataSet.TimeSteps(datasetIndex) = "SS" Then
                                        Else
                                            SinkValueList(Index1, CInt(tmpStringPlus)) = CSng(SinkValueList(Index1, CInt(tmpStringPlus)) + InterpolateInHeatArray(Index2, CSng(TempDataSet.TimeSteps(datasetIndex)), True))
                                        End If
                                    End If
                                    tmpStringPlus = tmpStringPlus + 1
                                Else
                                    'skip it 
                                End If
                            Next
                        End If
                    Next
                End If
                If FSO.FileExists(HeatRateFilename2) Then
                    For i1 = 0 To Heat2DataSet.NoNodes - 1
                        tmpStringPlus = 0
                        Index1 = BinarySearch(Heat2DataSet.NodeList(i1), BLNodeList, 0, -1, 0)
                        Index2 = Heat2DataSet.GetNodeIndex(Heat2DataSet.NodeList(i1))
                        If Index1 = -1 Then
                        Else
                            For datasetIndex = 0 To TempDataSet.NoTimesteps - 1
                                If datasetIndex = TempDataSet.SSIndex Or (datasetIndex >= TempDataSet.LastCycleStart And datasetIndex <= TempDataSet.LastCycleEnd) Then
                                    If TempDataSet.TimeSteps(datasetIndex) = "SS" Then
                                        SinkValueList(Index1, CInt(tmpStringPlus)) = SinkValueList(Index1, CInt(tmpStringPlus)) + Heat2DataSet.GetDataPoint(Index2, Heat2DataSet.SSIndex)
                                    Else
                                        If TempDataSet.TimeSteps(datasetIndex) = "SS" Then
                                            'do nothing (skip)
                                        Else
                                            SinkValueList(Index1, CInt(tmpStringPlus)) = CSng(SinkValueList(Index1, CInt(tmpStringPlus)) + InterpolateInHeatArray(Index2, CSng(TempDataSet.TimeSteps(datasetIndex)), False))
                                        End If
                                    End If
                                    tmpStringPlus = tmpStringPlus + 1
                                Else
                                    'skip it 
                                End If
                            Next
                        End If
                    Next
                End If


                ' Each row becomes a sink temperature: T = ((backload + heat) / CondSums /
                ' StefanBoltzman)^(1/4) − TempOffset. For example, a load of StefanBoltzman × 0.2
                ' × 300^4 with CondSums 0.2 and no heat gives 300 − TempOffset.
                For i1 = 0 To BLNodeList.GetUpperBound(0)
                    For i2 = 0 To SinkValueList.GetUpperBound(1)
                        SinkValueList(i1, i2) = CType((SinkValueList(i1, i2) / CondSums(i1) / StefanBoltzman) ^ (1 / 4) - TempOffset, Single)
                    Next
                Next
                ' The sink is blended with the node's own temperature: T^4 = (1 − 1/ε)·Ts^4 +
                ' (1/ε)·Tsink^4, using absolute temperatures. With ε = 0.5, Ts = 300 and Tsink =
                ' 250, this gives 7.8125e9 − 8.1e9, which is negative, so the value is replaced by
                ' LowerTemperatureConstraint. With ε = 1, the sink is unchanged.
                If DegradedEmissivity < 1 Or LowerTemperatureConstraint > -TempOffset Then
                    Dim SourceTemperature As Single
                    Dim TotalHeatFluxSquared As Single
                    For i1 = 0 To BLNodeList.GetUpperBound(0)
                        tmpStringPlus = 0
                        i = TempDataSet.GetNodeIndex(BLNodeList(i1))
                        If i = -1 Then Stop
                        ' i2 walks the time steps, and tmpStringPlus the sink columns kept from them.
                        For i2 = 0 To TempDataSet.NoTimesteps - 1
                            If i2 = TempDataSet.SSIndex Or (i2 >= TempDataSet.LastCycleStart And i2 <= TempDataSet.LastCycleEnd) Then
                                SourceTemperature = CSng(TempDataSet.GetDataPoint(i, i2))
                                TotalHeatFluxSquared = CSng((1! - 1! / DegradedEmissivity) * (SourceTemperature + TempOffset) ^ 4 + (1! / DegradedEmissivity) * (SinkValueList(i1, CInt(tmpStringPlus)) + TempOffset) ^ 4)
                                If TotalHeatFluxSquared < 0! Then
                                    SinkValueList(i1, CInt(tmpStringPlus)) = CSng(LowerTemperatureConstraint)
                                Else
                                    SinkValueList(i1, CInt(tmpStringPlus)) = CSng(TotalHeatFluxSquared ^ 0.25 - TempOffset)
                                End If
                                tmpStringPlus = tmpStringPlus + 1
                            Else
                                'skip it '
                            End If
                        Next
                    Next
                End If

ProcExit:       '************************************************
                tarpPreference.OptimizeDataStorage = prevOptimizeDataStorage
                ' Both normal completion and cancellation come here. The validation file is closed
                ' and the status panels and progress bar are cleared.
                If Not IsNothing(TempValidationStream) Then
                    TempValidationStream.Close()
                End If
                If FormOutput Then
                    If Not IsNothing(Status) Then Status.Panels(0).Text = "" : Status.Panels(2).Text = ""
                    If Not IsNothing(Progress) Then Progress.Visible = False
                    Application.DoEvents()
                End If
                Exit Sub
' Any runtime error lands here. The storage preference is restored, the error is reported and
' the open files are closed.
ProcErr:        '************************************************
                tarpPreference.OptimizeDataStorage = prevOptimizeDataStorage
                MsgBox("Error in Backload.Calculate: " & Err.Description)
                ErrorEncountered = True
                If Not IsNothing(ThermalFile) Then ThermalFile.Close()
                If Not IsNothing(TempValidationStream) Then TempValidationStream.Close()
                ' When a debugger is attached, Stop breaks into it at this point after the error
                ' has been reported.
                If Debugger.IsAttached Then Stop
            End Sub

        End Class

    End Class

End Class
