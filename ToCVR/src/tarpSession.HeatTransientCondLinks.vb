Partial Public Class tarpSession
    Inherits System.Windows.Forms.Control
    Partial Public Class tarpBinaryHeatMapCollection
        Inherits CollectionBase

        Partial Public Class tarpBinaryHeatMap


            '-START----- Variables for heat mapping file inputs --------------------------------

            '-END------- Variables for heat mapping file inputs --------------------------------


            '-START----- Variables for subnetwork ----------------------------------------------
            '-END------- Variables for subnetwork ----------------------------------------------


            '-START----- Variables for data submaps --------------------------------------------------------------

            ''' <summary>
            ''' This is progress for MakeCondLinks, from 0 to 100.
            ''' </summary>
            Public PercentCompleteNetwork As Byte

            ' conductor linkage useful for path making
            Dim CondNodeIMaster() As String
            Dim CondNodeJMaster() As String
            Dim CondNodeICondIndex() As Integer
            Dim CondNodeJCondIndex() As Integer
            ''' <summary>
            ''' There is one entry per conductor, in the same order as TMMNetwork.tmmConductors.
            ''' </summary>
            Private CondLinks() As CondLink
            '-END------- Variables for data submaps --------------------------------------------------------------

            ' these variables for conductor files

            'these variables for major groups

            ' these Heats organized in major groups


            ''' <summary>
            ''' Returns a Single(6, steps) array of heat flow from group GroupI to GroupJ at the
            ''' level chosen by GroupLevel (0 to 5). Rows 0 to 5 are the six directions and row 6 is
            ''' never written, so it stays zero. Names are matched case-insensitively. The result is
            ''' Nothing when GroupLevel is outside 0 to 5 or when no I/J name pair matches.
            ''' </summary>
            Function MakeHeatFlowTransient(ByVal GroupLevel As Byte, ByVal GroupI As String, ByVal GroupJ As String) As Single(,)
                Dim x As Integer

                Dim zNum, yNum As Integer
                Dim Flows(,) As Single

                Select Case GroupLevel

                    ' A name entry or a group argument that is Nothing throws at the ToUpper call.
                    Case 0 ' Major Group level
                        ' make an array of all heat flows between I and J groups in the continuous time series
                        ' dimension 6 for the six directions of heat flow; 0=+x, 1=-x, 2=+y, 3=-y, 4=+z, 5=-z
                        ' dimension is for time sequence
                        ReDim Flows(6, MajorGroupHeatFlows.GetUpperBound(1))

                        ' ReDim already fills the array with zeros, and this loop sets rows 0 to 5
                        ' to zero again.
                        For x = 0 To MajorGroupHeatFlows.GetUpperBound(1)
                            Flows(0, x) = 0
                            Flows(1, x) = 0
                            Flows(2, x) = 0
                            Flows(3, x) = 0
                            Flows(4, x) = 0
                            Flows(5, x) = 0
                        Next x

                        For yNum = 0 To MajorGroupNames.GetUpperBound(0)
                            If MajorGroupNames(yNum).ToUpper = GroupI.ToUpper Then
                                For zNum = 0 To MajorGroupNames.GetUpperBound(0)
                                    If MajorGroupNames(zNum).ToUpper = GroupJ.ToUpper Then
                                        ' same heat flow will be seen second time MajorGroupI, MajorGroupJ are swapped
                                        ' so copy all negative flows to opposing positive component
                                        For x = 0 To MajorGroupHeatFlows.GetUpperBound(1)
                                            ' The output rows are not a straight copy. Row 0 takes
                                            ' source direction 1, row 1 takes 3, row 2 takes 0,
                                            ' row 3 takes 2, and rows 4 and 5 keep their own
                                            ' index. All six levels use this mapping, so change
                                            ' them together.
                                            Flows(0, x) += MajorGroupHeatFlows(1, x, yNum, zNum)
                                            Flows(1, x) += MajorGroupHeatFlows(3, x, yNum, zNum)
                                            Flows(2, x) += MajorGroupHeatFlows(0, x, yNum, zNum)
                                            Flows(3, x) += MajorGroupHeatFlows(2, x, yNum, zNum)
                                            Flows(4, x) += MajorGroupHeatFlows(4, x, yNum, zNum)
                                            Flows(5, x) += MajorGroupHeatFlows(5, x, yNum, zNum)
                                        Next x

                                        MakeHeatFlowTransient = Flows
                                    End If
                                Next zNum
                            End If
                        Next yNum

                    Case 1 ' Minor Group level
                        ' make an array of all heat flows between I and J groups in the continuous time series
                        ' dimension 6 for the six directions of heat flow; 0=+x, 1=-x, 2=+y, 3=-y, 4=+z, 5=-z
                        ' dimension is for time sequence
                        ReDim Flows(6, MinorGroupHeatFlows.GetUpperBound(1))

                        For x = 0 To MinorGroupHeatFlows.GetUpperBound(1)
                            Flows(0, x) = 0
                            Flows(1, x) = 0
                            Flows(2, x) = 0
                            Flows(3, x) = 0
                            Flows(4, x) = 0
                            Flows(5, x) = 0
                        Next x

                        For yNum = 0 To MinorGroupNames.GetUpperBound(0)
                            If MinorGroupNames(yNum).ToUpper = GroupI.ToUpper Then
                                For zNum = 0 To MinorGroupNames.GetUpperBound(0)
                                    If MinorGroupNames(zNum).ToUpper = GroupJ.ToUpper Then
                                        ' same heat flow will be seen second time MajorGroupI, MajorGroupJ are swapped
                                        ' so copy all negative flows to opposing positive component
                                        For x = 0 To MinorGroupHeatFlows.GetUpperBound(1)
                                            Flows(0, x) += MinorGroupHeatFlows(1, x, yNum, zNum)
                                            Flows(1, x) += MinorGroupHeatFlows(3, x, yNum, zNum)
                                            Flows(2, x) += MinorGroupHeatFlows(0, x, yNum, zNum)
                                            Flows(3, x) += MinorGroupHeatFlows(2, x, yNum, zNum)
                                            Flows(4, x) += MinorGroupHeatFlows(4, x, yNum, zNum)
                                            Flows(5, x) += MinorGroupHeatFlows(5, x, yNum, zNum)
                                        Next x

                                        MakeHeatFlowTransient = Flows
                                    End If
                                Next zNum
                            End If
                        Next yNum

                    Case 2 ' Sub Group level
                        ' make an array of all heat flows between I and J groups in the continuous time series
                        ' dimension 6 for the six directions of heat flow; 0=+x, 1=-x, 2=+y, 3=-y, 4=+z, 5=-z
                        ' dimension is for time sequence
                        ReDim Flows(6, SubGroupHeatFlows.GetUpperBound(1))

                        For x = 0 To SubGroupHeatFlows.GetUpperBound(1)
                            Flows(0, x) = 0
                            Flows(1, x) = 0
                            Flows(2, x) = 0
                            Flows(3, x) = 0
                            Flows(4, x) = 0
                            Flows(5, x) = 0
                        Next x

                        For yNum = 0 To SubGroupNames.GetUpperBound(0)
                            If SubGroupNames(yNum).ToUpper = GroupI.ToUpper Then
                                For zNum = 0 To SubGroupNames.GetUpperBound(0)
                                    If SubGroupNames(zNum).ToUpper = GroupJ.ToUpper Then
                                        ' same heat flow will be seen second time MajorGroupI, MajorGroupJ are swapped
                                        ' so copy all negative flows to opposing positive component
                                        For x = 0 To SubGroupHeatFlows.GetUpperBound(1)
                                            Flows(0, x) += SubGroupHeatFlows(1, x, yNum, zNum)
                                            Flows(1, x) += SubGroupHeatFlows(3, x, yNum, zNum)
                                            Flows(2, x) += SubGroupHeatFlows(0, x, yNum, zNum)
                                            Flows(3, x) += SubGroupHeatFlows(2, x, yNum, zNum)
                                            Flows(4, x) += SubGroupHeatFlows(4, x, yNum, zNum)
                                            Flows(5, x) += SubGroupHeatFlows(5, x, yNum, zNum)
                                        Next x

                                        MakeHeatFlowTransient = Flows
                                    End If
                                Next zNum
                            End If
                        Next yNum

                    Case 3 ' Sub Group 2 level
                        ' make an array of all heat flows between I and J groups in the continuous time series
                        ' dimension 6 for the six directions of heat flow; 0=+x, 1=-x, 2=+y, 3=-y, 4=+z, 5=-z
                        ' dimension is for time sequence
                        ReDim Flows(6, Sub2GroupHeatFlows.GetUpperBound(1))

                        For x = 0 To Sub2GroupHeatFlows.GetUpperBound(1)
                            Flows(0, x) = 0
                            Flows(1, x) = 0
                            Flows(2, x) = 0
                            Flows(3, x) = 0
                            Flows(4, x) = 0
                            Flows(5, x) = 0
                        Next x


                        For yNum = 0 To Sub2GroupNames.GetUpperBound(0)
                            If Sub2GroupNames(yNum).ToUpper = GroupI.ToUpper Then
                                For zNum = 0 To Sub2GroupNames.GetUpperBound(0)
                                    If Sub2GroupNames(zNum).ToUpper = GroupJ.ToUpper Then
                                        ' same heat flow will be seen second time MajorGroupI, MajorGroupJ are swapped
                                        ' so copy all negative flows to opposing positive component
                                        For x = 0 To Sub2GroupHeatFlows.GetUpperBound(1)
                                            Flows(0, x) += Sub2GroupHeatFlows(1, x, yNum, zNum)
                                            Flows(1, x) += Sub2GroupHeatFlows(3, x, yNum, zNum)
                                            Flows(2, x) += Sub2GroupHeatFlows(0, x, yNum, zNum)
                                            Flows(3, x) += Sub2GroupHeatFlows(2, x, yNum, zNum)
                                            Flows(4, x) += Sub2GroupHeatFlows(4, x, yNum, zNum)
                                            Flows(5, x) += Sub2GroupHeatFlows(5, x, yNum, zNum)
                                        Next x

                                        MakeHeatFlowTransient = Flows
                                    End If
                                Next zNum
                            End If
                        Next yNum

                    Case 4 ' Sub Group 3 level
                        ' make an array of all heat flows between I and J groups in the continuous time series
                        ' dimension 6 for the six directions of heat flow; 0=+x, 1=-x, 2=+y, 3=-y, 4=+z, 5=-z
                        ' dimension is for time sequence
                        ReDim Flows(6, Sub3GroupHeatFlows.GetUpperBound(1))

                        For x = 0 To Sub3GroupHeatFlows.GetUpperBound(1)
                            Flows(0, x) = 0
                            Flows(1, x) = 0
                            Flows(2, x) = 0
                            Flows(3, x) = 0
                            Flows(4, x) = 0
                            Flows(5, x) = 0
                        Next x

                        For yNum = 0 To Sub3GroupNames.GetUpperBound(0)
                            If Sub3GroupNames(yNum).ToUpper = GroupI.ToUpper Then
                                For zNum = 0 To Sub3GroupNames.GetUpperBound(0)
                                    If Sub3GroupNames(zNum).ToUpper = GroupJ.ToUpper Then
                                        ' same heat flow will be seen second time MajorGroupI, MajorGroupJ are swapped
                                        ' so copy all negative flows to opposing positive component
                                        For x = 0 To Sub3GroupHeatFlows.GetUpperBound(1)
                                            Flows(0, x) += Sub3GroupHeatFlows(1, x, yNum, zNum)
                                            Flows(1, x) += Sub3GroupHeatFlows(3, x, yNum, zNum)
                                            Flows(2, x) += Sub3GroupHeatFlows(0, x, yNum, zNum)
                                            Flows(3, x) += Sub3GroupHeatFlows(2, x, yNum, zNum)
                                            Flows(4, x) += Sub3GroupHeatFlows(4, x, yNum, zNum)
                                            Flows(5, x) += Sub3GroupHeatFlows(5, x, yNum, zNum)
                                        Next x

                                        MakeHeatFlowTransient = Flows
                                    End If
                                Next zNum
                            End If
                        Next yNum


                    Case 5 ' Over Node Major Submodel Group level
                        ' make an array of all heat flows between I and J groups in the continuous time series
                        ' dimension 6 for the six directions of heat flow; 0=+x, 1=-x, 2=+y, 3=-y, 4=+z, 5=-z
                        ' dimension is for time sequence
                        ReDim Flows(6, MajorSubmodelGroupHeatFlows.GetUpperBound(1))

                        For x = 0 To MajorSubmodelGroupHeatFlows.GetUpperBound(1)
                            Flows(0, x) = 0
                            Flows(1, x) = 0
                            Flows(2, x) = 0
                            Flows(3, x) = 0
                            Flows(4, x) = 0
                            Flows(5, x) = 0
                        Next x

                        ' for continuous heat flow input version
                        For yNum = 0 To MajorSubmodelGroupNames.GetUpperBound(0)
                            If MajorSubmodelGroupNames(yNum).ToUpper = GroupI.ToUpper Then
                                For zNum = 0 To MajorSubmodelGroupNames.GetUpperBound(0)
                                    If MajorSubmodelGroupNames(zNum).ToUpper = GroupJ.ToUpper Then
                                        ' same heat flow will be seen second time MajorGroupI, MajorGroupJ are swapped
                                        ' so copy all negative flows to opposing positive component
                                        For x = 0 To MajorSubmodelGroupHeatFlows.GetUpperBound(1)
                                            Flows(0, x) += MajorSubmodelGroupHeatFlows(1, x, yNum, zNum)
                                            Flows(1, x) += MajorSubmodelGroupHeatFlows(3, x, yNum, zNum)
                                            Flows(2, x) += MajorSubmodelGroupHeatFlows(0, x, yNum, zNum)
                                            Flows(3, x) += MajorSubmodelGroupHeatFlows(2, x, yNum, zNum)
                                            Flows(4, x) += MajorSubmodelGroupHeatFlows(4, x, yNum, zNum)
                                            Flows(5, x) += MajorSubmodelGroupHeatFlows(5, x, yNum, zNum)
                                        Next x

                                        MakeHeatFlowTransient = Flows
                                    End If
                                Next zNum
                            End If
                        Next yNum
                End Select

            End Function

            ''' <summary>
            ''' Fills CondLinks and the I/J name arrays from TMMNetwork. Temps and Conds must
            ''' already be loaded, because every conductor is looked up in them.
            ''' </summary>
            Sub MakeCondLinks()
                ' will determine the submodel index _No, and groups I and J _No and index
                ' and make CondLink structures
                ' reorders nodes I and J if necessary such that nodeI=Master and nodeJ=Slave
                ' will sort ascending on _No

                If IsNothing(TMMNetwork) Then Exit Sub
                ' When only groups are calculated, no links are built, and the arrays keep
                ' whatever they held before.
                If ToCVR.OnlyCalculateGroups Then Exit Sub

                ' Progress is reset before the empty-network exit, so an empty network reports 0.
                PercentCompleteNetwork = 0
                With TMMNetwork

                    ' no point in doing this
                    If .tmmConductors.Count = 0 Then Exit Sub

                    ' dimension the number Nodes
                    ReDim CondLinks(.tmmConductors.Count - 1)

                    ReDim CondNodeIMaster(.tmmConductors.Count - 1)
                    ReDim CondNodeICondIndex(.tmmConductors.Count - 1)
                    ReDim CondNodeJMaster(.tmmConductors.Count - 1)
                    ReDim CondNodeJCondIndex(.tmmConductors.Count - 1)

                    ' need conductors reordered master/slave
                    Dim OrderedNodes As Boolean = False
                    ' The order is judged from the first two conductors only. If both have a
                    ' nonzero IndexForNodeJ, every conductor is assumed to carry one. Those values
                    ' must then cover 0 to Count-1 once each. A repeated value overwrites an
                    ' earlier slot, and a missing one leaves that slot Nothing.
                    If .tmmConductors.Count > 1 AndAlso .tmmConductors(0).IndexForNodeJ <> 0 AndAlso .tmmConductors(1).IndexForNodeJ <> 0 Then
                        OrderedNodes = True
                    End If

                    For nct = 0 To .tmmConductors.Count - 1

                        'update percent complete by whole numbers
                        If nct > 1 AndAlso ((nct * 100) / (TMMNetwork.tmmConductors.Count - 1)) > PercentCompleteNetwork Then
                            PercentCompleteNetwork += 1
                            If PercentCompleteNetwork > 100 Then PercentCompleteNetwork = 100
                        End If

                        ' make link strings for start and end nodes
                        CondNodeIMaster(nct) = .tmmConductors(nct).SubmodelI.Replace(".", "").Trim & "." & .tmmConductors(nct).NodeI.ToString
                        CondNodeICondIndex(nct) = nct

                        ' after reordering of master/slave, NodeJ index may not be array index
                        ' all conductors need to be reordered such that J node index = array index
                        If OrderedNodes Then
                            ' In the ordered case, slot IndexForNodeJ is filled instead of slot
                            ' nct, so the J arrays come out already ordered and the sort below is
                            ' skipped.
                            CondNodeJMaster(.tmmConductors(nct).IndexForNodeJ) = .tmmConductors(nct).SubmodelJ.Replace(".", "").Trim & "." & .tmmConductors(nct).NodeJ.ToString
                            CondNodeJCondIndex(.tmmConductors(nct).IndexForNodeJ) = nct
                        Else
                            CondNodeJMaster(nct) = .tmmConductors(nct).SubmodelJ.Replace(".", "").Trim & "." & .tmmConductors(nct).NodeJ.ToString
                            CondNodeJCondIndex(nct) = nct
                        End If

                        CondLinks(nct).CondNo = .tmmConductors(nct).Submodel.Replace(".", "").Trim & "." & .tmmConductors(nct).CondNo.ToString
                        ' A -1 index means the node name was not matched in Temps. Stop halts here
                        ' when a debugger is attached.
                        CondLinks(nct).NodeIIndex = Temps.GetNodeIndex(CondNodeIMaster(nct))
                        If CondLinks(nct).NodeIIndex = -1 AndAlso System.Diagnostics.Debugger.IsAttached Then Stop
                        If OrderedNodes Then
                            ' This reads the slot that was written for this same conductor a few
                            ' lines above, so it is this conductor's own J node.
                            CondLinks(nct).NodeJIndex = Temps.GetNodeIndex(CondNodeJMaster(.tmmConductors(nct).IndexForNodeJ))
                        Else
                            CondLinks(nct).NodeJIndex = Temps.GetNodeIndex(CondNodeJMaster(nct))
                        End If
                        If CondLinks(nct).NodeJIndex = -1 AndAlso System.Diagnostics.Debugger.IsAttached Then Stop
                        ' The dash is removed only for the Conds lookup. CondNo itself keeps it.
                        CondLinks(nct).CondIndex = Conds.GetNodeIndex(CondLinks(nct).CondNo.Replace("-", ""))
                        ' Only "L", "R" and "Rk" are mapped, and the match is case-sensitive. Any
                        ' other type leaves CondType at its default value.
                        If .tmmConductors(nct).CondType = "L" Then CondLinks(nct).CondType = tmmBaseObject.CondTypes.Capacitive
                        If .tmmConductors(nct).CondType = "R" Then CondLinks(nct).CondType = tmmBaseObject.CondTypes.Resistive
                        If .tmmConductors(nct).CondType = "Rk" Then CondLinks(nct).CondType = tmmBaseObject.CondTypes.Admittive
                    Next nct

                    If OrderedNodes = False Then
                        ' The J names are sorted, and the index array is passed along with them so
                        ' each name keeps its conductor position.
                        Common.QuickSort(CondNodeJMaster, 0, .tmmConductors.Count - 1, True, Common.CompareOptions.LongThenString, CondNodeJCondIndex, Nothing, Nothing, Nothing, -1, False, "tarpBinaryHeatMap.MakeCondLinks")
                    End If

                End With
            End Sub

            Sub MakeCondLinks(ByVal SortNodeIs As Boolean)
                ' will determine the submodel index _No, and groups I and J _No and index
                ' and make CondLink structures
                ' reorders nodes I and J if necessary such that nodeI=Master and nodeJ=Slave
                ' will sort ascending on _No

                If IsNothing(TMMNetwork) Then Exit Sub


                ' With no conductors, ReDim to -1 gives empty arrays, and the sorts below are
                ' called on the range 0 to -1.
                With TMMNetwork

                    ' dimension the number Nodes
                    ReDim CondLinks(.tmmConductors.Count - 1)

                    ReDim CondNodeIMaster(.tmmConductors.Count - 1)
                    ReDim CondNodeICondIndex(.tmmConductors.Count - 1)
                    ReDim CondNodeJMaster(.tmmConductors.Count - 1)
                    ReDim CondNodeJCondIndex(.tmmConductors.Count - 1)

                    For nct = 0 To .tmmConductors.Count - 1
                        ' make link strings for start and end nodes
                        CondNodeIMaster(nct) = .tmmConductors(nct).SubmodelI.Replace(".", "").Trim & "." & .tmmConductors(nct).NodeI.ToString
                        CondNodeICondIndex(nct) = nct
                        CondNodeJMaster(nct) = .tmmConductors(nct).SubmodelJ.Replace(".", "").Trim & "." & .tmmConductors(nct).NodeJ.ToString
                        CondNodeJCondIndex(nct) = nct
                        CondLinks(nct).CondNo = .tmmConductors(nct).Submodel.Replace(".", "").Trim & "." & .tmmConductors(nct).CondNo.ToString
                        CondLinks(nct).NodeIIndex = Temps.GetNodeIndex(CondNodeIMaster(nct))
                        ' A -1 index means the name was not matched in Temps. Stop halts here when
                        ' a debugger is attached.
                        If CondLinks(nct).NodeIIndex = -1 AndAlso System.Diagnostics.Debugger.IsAttached Then Stop
                        CondLinks(nct).NodeJIndex = Temps.GetNodeIndex(CondNodeJMaster(nct))
                        If CondLinks(nct).NodeJIndex = -1 AndAlso System.Diagnostics.Debugger.IsAttached Then Stop
                        ' The dash is removed only for the Conds lookup. CondNo itself keeps it.
                        CondLinks(nct).CondIndex = Conds.GetNodeIndex(CondLinks(nct).CondNo.Replace("-", ""))
                        If .tmmConductors(nct).CondType = "L" Then CondLinks(nct).CondType = tmmBaseObject.CondTypes.Capacitive
                        If .tmmConductors(nct).CondType = "R" Then CondLinks(nct).CondType = tmmBaseObject.CondTypes.Resistive
                        If .tmmConductors(nct).CondType = "Rk" Then CondLinks(nct).CondType = tmmBaseObject.CondTypes.Admittive
                    Next nct

                    If SortNodeIs Then
                        Common.QuickSort(CondNodeIMaster, 0, .tmmConductors.Count - 1, True, Common.CompareOptions.LongThenString, CondNodeICondIndex, Nothing, Nothing, Nothing, -1, False, "tarpBinaryHeatMap.MakeCondLinks")
                    End If
                    Common.QuickSort(CondNodeJMaster, 0, .tmmConductors.Count - 1, True, Common.CompareOptions.LongThenString, CondNodeJCondIndex, Nothing, Nothing, Nothing, -1, False, "tarpBinaryHeatMap.MakeCondLinks")

                End With
            End Sub


            Sub Properties()
                ' show the properties of the selected heat mapping
            End Sub

            ''' <summary>
            ''' Copies the file settings and the subnetwork arrays only. Temps, Conds, TMMNetwork,
            ''' CondLinks and the group arrays are left Nothing in the copy.
            ''' </summary>
            Function Clone() As tarpBinaryHeatMap
                Dim x As Integer
                Clone = New tarpBinaryHeatMap
                With Clone

                    .TempFileName = TempFileName
                    .TempFormat = TempFormat

                    .HeatFileName = HeatFileName
                    .HeatFormat = HeatFormat

                    .CondFileName = CondFileName
                    .CondFormat = CondFormat

                    .FileName = FileName
                    .TMMFormat = TMMFormat
                    .TMMInputFile = TMMInputFile
                    .TMMOutputFile = TMMOutputFile

                    ' BoundaryNodes and NodeSubNetwork must not be Nothing, or GetUpperBound
                    ' throws. New arrays are allocated, so the copy does not share them with this
                    ' instance.
                    ReDim .BoundaryNodes(BoundaryNodes.GetUpperBound(0))
                    For x = 0 To .BoundaryNodes.GetUpperBound(0)
                        .BoundaryNodes(x) = BoundaryNodes(x)
                    Next x

                    ReDim .NodeSubNetwork(NodeSubNetwork.GetUpperBound(0))
                    For x = 0 To .NodeSubNetwork.GetUpperBound(0)
                        .NodeSubNetwork(x) = NodeSubNetwork(x)
                    Next x

                    .SubNetworkLevels = SubNetworkLevels


                End With
            End Function

        End Class


    End Class


End Class
