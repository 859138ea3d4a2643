#Const Debugging = 0


Partial Public Class tarpSession
    Inherits Control

    Partial Public Class tarpBinaryHeatMapCollection
        Inherits CollectionBase

        Partial Public Class tarpBinaryHeatMap


            ''' <summary>
            ''' Builds five nested levels of group names, maps each node to its group at every
            ''' level, then adds every conductor's conductance and heat flow into per-level arrays
            ''' indexed (kind, output step, group I, group J).
            ''' </summary>
            Public Sub MakeSubmodelHeatFlows()
                Dim SubmodelIIndex, SubmodelJIndex, ThermalCondIndex As Integer
                Dim ThermCondNames() As String
                Dim ThermalCondData As Single
                Dim LTemps As New tarpGroupCollection
                Dim LZResistence, HeatFlow As Single
                Dim I, MajorNodeIIndex, MinorNodeIIndex, SubNodeIIndex, Sub2NodeIIndex, Sub3NodeIIndex, j, MajorNodeJIndex, MinorNodeJIndex, SubNodeJIndex, Sub2NodeJIndex, Sub3NodeJIndex, NodeIIndex As Integer
                Dim NodeIITemp, NodeJITemp As Single
                Dim NodeIJIndex As Integer
                Dim NodeIJTemp As Single
                Dim NodeINIndex, NodeJIndex, TSNum As Integer
                Dim LevelINum, LevelJNum As Integer
                Dim LGroups As New tarpGroupCollection
                Dim LevelINodeName, LevelJNodeName As String

                PercentCompleteSubmodel = 0

                If IsNothing(CoverLogStream) = False Then
                    CoverLogStream.WriteLine("Making BHF Submodel HeatFlows")
                    CoverLogStream.Flush()
                End If

#If Debugging = 0 Then
                ' Any runtime error jumps to TryError and halts at Stop, leaving the arrays partly
                ' filled. With Debugging set to 1 the handler is compiled out and errors propagate
                ' to the caller instead.
                On Error GoTo TryError
#End If
                LGroups = Temps.LocalSubmodelGroups

                MajorNodeIIndex = 0
                MinorNodeIIndex = 0
                SubNodeIIndex = 0
                Sub2NodeIIndex = 0
                Sub3NodeIIndex = 0


                With Me
                    ' Each array gets LGroups.Count + 1 slots, so one slot is left over for the
                    ' "Misc" entry added after the loop.
                    ReDim MajorSubmodelGroupNames(LGroups.Count), MinorSubmodelGroupNames(LGroups.Count), SubSubmodelGroupNames(LGroups.Count), Sub2SubmodelGroupNames(LGroups.Count), Sub3SubmodelGroupNames(LGroups.Count)
                    'get names of groups in gh
                    For I = 0 To LGroups.Count - 1
                        Select Case LGroups(I).GroupLevel
                            Case 1
                                MajorSubmodelGroupNames(MajorNodeIIndex) = LGroups(I).GroupName
                                MajorNodeIIndex = MajorNodeIIndex + 1
                            Case 2
                                MinorSubmodelGroupNames(MinorNodeIIndex) = LGroups(I).GroupName
                                MinorNodeIIndex = MinorNodeIIndex + 1
                            Case 3
                                SubSubmodelGroupNames(SubNodeIIndex) = LGroups(I).GroupName
                                SubNodeIIndex = SubNodeIIndex + 1
                            Case 4
                                Sub2SubmodelGroupNames(Sub2NodeIIndex) = LGroups(I).GroupName
                                Sub2NodeIIndex = Sub2NodeIIndex + 1
                            Case 5
                                Sub3SubmodelGroupNames(Sub3NodeIIndex) = LGroups(I).GroupName
                                Sub3NodeIIndex = Sub3NodeIIndex + 1
                        End Select
                        'assume groups lower in the hierarchy are part of higher groupings instead of higher groupings that refer to children groups
                        'instead of position in the listing of other group names lower in the hierarchy
                        'and that the grouping element is at the end of an implicit hierarchy so groupings name at element I - 1 will hold for element I - 2 & I - 3
                        If LGroups(I).NodesInGroup.GetUpperBound(0) > 0 Then 'not an active group, but has children groups
                            ' A group that holds nodes is also listed under its own name at every
                            ' deeper level down to 5. For example, a level 2 group with nodes
                            ' appears in the Minor, Sub, Sub2 and Sub3 lists, so its nodes still
                            ' have a column at levels 3 to 5.
                            For j = LGroups(I).GroupLevel + 1 To 5
                                Select Case j
                                    Case 1
                                        MajorSubmodelGroupNames(MajorNodeIIndex) = LGroups(I).GroupName
                                        MajorNodeIIndex = MajorNodeIIndex + 1
                                    Case 2
                                        MinorSubmodelGroupNames(MinorNodeIIndex) = LGroups(I).GroupName
                                        MinorNodeIIndex = MinorNodeIIndex + 1
                                    Case 3
                                        SubSubmodelGroupNames(SubNodeIIndex) = LGroups(I).GroupName
                                        SubNodeIIndex = SubNodeIIndex + 1
                                    Case 4
                                        Sub2SubmodelGroupNames(Sub2NodeIIndex) = LGroups(I).GroupName
                                        Sub2NodeIIndex = Sub2NodeIIndex + 1
                                    Case 5
                                        Sub3SubmodelGroupNames(Sub3NodeIIndex) = LGroups(I).GroupName
                                        Sub3NodeIIndex = Sub3NodeIIndex + 1
                                End Select
                            Next j
                        End If
                    Next 'I
                    ' "Misc" goes in the slot just after the last real name. After the ReDim
                    ' Preserve below it is the final element, and nodes that have no group are
                    ' sent to this index.
                    MajorSubmodelGroupNames(MajorNodeIIndex) = "Misc"
                    MinorSubmodelGroupNames(MinorNodeIIndex) = "Misc"
                    SubSubmodelGroupNames(SubNodeIIndex) = "Misc"
                    Sub2SubmodelGroupNames(Sub2NodeIIndex) = "Misc"
                    Sub3SubmodelGroupNames(Sub3NodeIIndex) = "Misc"
                    ReDim Preserve MajorSubmodelGroupNames(MajorNodeIIndex), MinorSubmodelGroupNames(MinorNodeIIndex), SubSubmodelGroupNames(SubNodeIIndex), Sub2SubmodelGroupNames(Sub2NodeIIndex), Sub3SubmodelGroupNames(Sub3NodeIIndex)
                    ' With no level 1 groups the method returns here, and the heat flow arrays are
                    ' never allocated.
                    If MajorNodeIIndex = 0 Then Exit Sub
                    'Sort the names of the groups
                    Call QuickSort(MajorSubmodelGroupNames, 0, MajorSubmodelGroupNames.GetUpperBound(0) - 1, True, CompareOptions.LongThenString, "tarpBinaryHeatMap.MakeSubmodelHeatFlows")
                    Call QuickSort(MinorSubmodelGroupNames, 0, MinorSubmodelGroupNames.GetUpperBound(0) - 1, True, CompareOptions.LongThenString, "tarpBinaryHeatMap.MakeSubmodelHeatFlows")
                    Call QuickSort(SubSubmodelGroupNames, 0, SubSubmodelGroupNames.GetUpperBound(0) - 1, True, CompareOptions.LongThenString, "tarpBinaryHeatMap.MakeSubmodelHeatFlows")
                    Call QuickSort(Sub2SubmodelGroupNames, 0, Sub2SubmodelGroupNames.GetUpperBound(0) - 1, True, CompareOptions.LongThenString, "tarpBinaryHeatMap.MakeSubmodelHeatFlows")
                    Call QuickSort(Sub3SubmodelGroupNames, 0, Sub3SubmodelGroupNames.GetUpperBound(0) - 1, True, CompareOptions.LongThenString, "tarpBinaryHeatMap.MakeSubmodelHeatFlows")

                    ' The first dimension holds pairs of values: 0/1 are linear conductance and
                    ' heat flow, 2/3 are radiative, and 4/5 are "Rk" radiative. The last two
                    ' dimensions run from 0 to the Misc index inclusive.
                    ReDim MajorSubmodelGroupHeatFlows(5, Temps.NoTimesteps - 1, MajorNodeIIndex, MajorNodeIIndex)
                    ReDim MinorSubmodelGroupHeatFlows(5, Temps.NoTimesteps - 1, MinorNodeIIndex, MinorNodeIIndex)
                    ReDim SubSubmodelGroupHeatFlows(5, Temps.NoTimesteps - 1, SubNodeIIndex, SubNodeIIndex)
                    ReDim Sub2SubmodelGroupHeatFlows(5, Temps.NoTimesteps - 1, Sub2NodeIIndex, Sub2NodeIIndex)
                    ReDim Sub3SubmodelGroupHeatFlows(5, Temps.NoTimesteps - 1, Sub3NodeIIndex, Sub3NodeIIndex)
                    ' The node tables start with 1001 rows and grow 1000 at a time in the loop
                    ' below.
                    ReDim NodeSubmodelGroupAssignments(4, 1000), NodeSubmodelGroupNames(1000), NodeSubmodelGroupIndexes(1000)

                    NodeINIndex = 0
                    'for each node determine it's submodel in each hierarchy of submodels
                    For I = 0 To LGroups.Count - 1
                        ' Nodes are read from index 1, so an upper bound of 0 means the group
                        ' holds no nodes. For such a group the j loop below does not run, so
                        ' indexes left over from an earlier group are never stored.
                        If LGroups(I).NodesInGroup.GetUpperBound(0) > 0 Then 'not an active group, but has children groups
                            Select Case LGroups(I).GroupLevel
                                Case 1
                                    ' A level 1 group is its own ancestor, so its name is looked
                                    ' up at every level.
                                    MajorNodeIIndex = BinarySearch(LGroups(I).GroupName, MajorSubmodelGroupNames, 0, -1, MajorSubmodelGroupNames.GetUpperBound(0) - 1)
                                    MinorNodeIIndex = BinarySearch(LGroups(I).GroupName, MinorSubmodelGroupNames, 0, -1, MinorSubmodelGroupNames.GetUpperBound(0) - 1)
                                    SubNodeIIndex = BinarySearch(LGroups(I).GroupName, SubSubmodelGroupNames, 0, -1, SubSubmodelGroupNames.GetUpperBound(0) - 1)
                                    Sub2NodeIIndex = BinarySearch(LGroups(I).GroupName, Sub2SubmodelGroupNames, 0, -1, Sub2SubmodelGroupNames.GetUpperBound(0) - 1)
                                    Sub3NodeIIndex = BinarySearch(LGroups(I).GroupName, Sub3SubmodelGroupNames, 0, -1, Sub3SubmodelGroupNames.GetUpperBound(0) - 1)
                                Case 2
                                    ' Levels above the group's own level are found through
                                    ' ParentGroup. LGroups is indexed by that parent's name to
                                    ' walk further up the chain.
                                    MajorNodeIIndex = BinarySearch(LGroups(I).ParentGroup, MajorSubmodelGroupNames, 0, -1, MajorSubmodelGroupNames.GetUpperBound(0) - 1)
                                    MinorNodeIIndex = BinarySearch(LGroups(I).GroupName, MinorSubmodelGroupNames, 0, -1, MinorSubmodelGroupNames.GetUpperBound(0) - 1)
                                    SubNodeIIndex = BinarySearch(LGroups(I).GroupName, SubSubmodelGroupNames, 0, -1, SubSubmodelGroupNames.GetUpperBound(0) - 1)
                                    Sub2NodeIIndex = BinarySearch(LGroups(I).GroupName, Sub2SubmodelGroupNames, 0, -1, Sub2SubmodelGroupNames.GetUpperBound(0) - 1)
                                    Sub3NodeIIndex = BinarySearch(LGroups(I).GroupName, Sub3SubmodelGroupNames, 0, -1, Sub3SubmodelGroupNames.GetUpperBound(0) - 1)
                                Case 3
                                    MajorNodeIIndex = BinarySearch(LGroups(LGroups(I).ParentGroup).ParentGroup, MajorSubmodelGroupNames, 0, -1, MajorSubmodelGroupNames.GetUpperBound(0) - 1)
                                    MinorNodeIIndex = BinarySearch(LGroups(I).ParentGroup, MinorSubmodelGroupNames, 0, -1, MinorSubmodelGroupNames.GetUpperBound(0) - 1)
                                    SubNodeIIndex = BinarySearch(LGroups(I).GroupName, SubSubmodelGroupNames, 0, -1, SubSubmodelGroupNames.GetUpperBound(0) - 1)
                                    Sub2NodeIIndex = BinarySearch(LGroups(I).GroupName, Sub2SubmodelGroupNames, 0, -1, Sub2SubmodelGroupNames.GetUpperBound(0) - 1)
                                    Sub3NodeIIndex = BinarySearch(LGroups(I).GroupName, Sub3SubmodelGroupNames, 0, -1, Sub3SubmodelGroupNames.GetUpperBound(0) - 1)
                                Case 4
                                    MajorNodeIIndex = BinarySearch(LGroups(LGroups(LGroups(I).ParentGroup).ParentGroup).ParentGroup, MajorSubmodelGroupNames, 0, -1, MajorSubmodelGroupNames.GetUpperBound(0) - 1)
                                    MinorNodeIIndex = BinarySearch(LGroups(LGroups(I).ParentGroup).ParentGroup, MinorSubmodelGroupNames, 0, -1, MinorSubmodelGroupNames.GetUpperBound(0) - 1)
                                    SubNodeIIndex = BinarySearch(LGroups(I).ParentGroup, SubSubmodelGroupNames, 0, -1, SubSubmodelGroupNames.GetUpperBound(0) - 1)
                                    Sub2NodeIIndex = BinarySearch(LGroups(I).GroupName, Sub2SubmodelGroupNames, 0, -1, Sub2SubmodelGroupNames.GetUpperBound(0) - 1)
                                    Sub3NodeIIndex = BinarySearch(LGroups(I).GroupName, Sub3SubmodelGroupNames, 0, -1, Sub3SubmodelGroupNames.GetUpperBound(0) - 1)
                                Case 5
                                    MajorNodeIIndex = BinarySearch(LGroups(LGroups(LGroups(LGroups(I).ParentGroup).ParentGroup).ParentGroup).ParentGroup, MajorSubmodelGroupNames, 0, -1, MajorSubmodelGroupNames.GetUpperBound(0) - 1)
                                    MinorNodeIIndex = BinarySearch(LGroups(LGroups(LGroups(I).ParentGroup).ParentGroup).ParentGroup, MinorSubmodelGroupNames, 0, -1, MinorSubmodelGroupNames.GetUpperBound(0) - 1)
                                    SubNodeIIndex = BinarySearch(LGroups(LGroups(I).ParentGroup).ParentGroup, SubSubmodelGroupNames, 0, -1, SubSubmodelGroupNames.GetUpperBound(0) - 1)
                                    Sub2NodeIIndex = BinarySearch(LGroups(I).ParentGroup, Sub2SubmodelGroupNames, 0, -1, Sub2SubmodelGroupNames.GetUpperBound(0) - 1)
                                    Sub3NodeIIndex = BinarySearch(LGroups(I).GroupName, Sub3SubmodelGroupNames, 0, -1, Sub3SubmodelGroupNames.GetUpperBound(0) - 1)
                            End Select
                        End If
                        For j = 1 To LGroups(I).NodesInGroup.GetUpperBound(0)
                            ' A major index of -1 means the level 1 ancestor was not found. All
                            ' five levels then point at the Misc slot, which is each list's upper
                            ' bound.
                            If MajorNodeIIndex = -1 Then
                                NodeSubmodelGroupAssignments(0, NodeINIndex) = MajorSubmodelGroupNames.GetUpperBound(0)
                                NodeSubmodelGroupAssignments(1, NodeINIndex) = MinorSubmodelGroupNames.GetUpperBound(0)
                                NodeSubmodelGroupAssignments(2, NodeINIndex) = SubSubmodelGroupNames.GetUpperBound(0)
                                NodeSubmodelGroupAssignments(3, NodeINIndex) = Sub2SubmodelGroupNames.GetUpperBound(0)
                                NodeSubmodelGroupAssignments(4, NodeINIndex) = Sub3SubmodelGroupNames.GetUpperBound(0)
                                NodeSubmodelGroupNames(NodeINIndex) = LGroups(I).NodesInGroup(j)
                                ' This records the node's original row. After the names are sorted
                                ' at the QuickSort below, it still points to the matching column
                                ' of NodeSubmodelGroupAssignments.
                                NodeSubmodelGroupIndexes(NodeINIndex) = NodeINIndex
                            Else
                                NodeSubmodelGroupAssignments(0, NodeINIndex) = MajorNodeIIndex
                                NodeSubmodelGroupAssignments(1, NodeINIndex) = MinorNodeIIndex
                                NodeSubmodelGroupAssignments(2, NodeINIndex) = SubNodeIIndex
                                NodeSubmodelGroupAssignments(3, NodeINIndex) = Sub2NodeIIndex
                                NodeSubmodelGroupAssignments(4, NodeINIndex) = Sub3NodeIIndex
                                NodeSubmodelGroupNames(NodeINIndex) = LGroups(I).NodesInGroup(j)
                                NodeSubmodelGroupIndexes(NodeINIndex) = NodeINIndex
                            End If
                            NodeINIndex = NodeINIndex + 1
                            ' The tables grow only when the next write would go past the end, so
                            ' they are always one step ahead of NodeINIndex.
                            If NodeINIndex > NodeSubmodelGroupAssignments.GetUpperBound(1) Then
                                ReDim Preserve NodeSubmodelGroupAssignments(4, NodeINIndex + 1000), NodeSubmodelGroupNames(NodeINIndex + 1000), NodeSubmodelGroupIndexes(NodeINIndex + 1000)
                            End If
                        Next j
                    Next I
                End With

                ' This trims the tables to the NodeINIndex rows actually written.
                ReDim Preserve NodeSubmodelGroupAssignments(4, NodeINIndex - 1), NodeSubmodelGroupNames(NodeINIndex - 1), NodeSubmodelGroupIndexes(NodeINIndex - 1)
                ' The names are sorted over the full range and NodeSubmodelGroupIndexes is carried
                ' along with them. This keeps each name linked to its assignment row for the
                ' BinarySearch lookups per conductor.
                Call QuickSort(NodeSubmodelGroupNames, 0, NodeSubmodelGroupNames.GetUpperBound(0), True, CompareOptions.LongThenString, NodeSubmodelGroupIndexes, Nothing, Nothing, Nothing, -1, False, "tarpBinaryHeatMap.MakeSubmodelHeatFlows")


                ThermCondNames = {"L", "L", "L", "L", "L", "R", "R", "R", "R", "R", "Rk", "Rk", "Rk", "Rk", "Rk"}

                TSNum = 0
                ' With no TMMNetwork the heat flow arrays stay allocated but all zero.
                If IsNothing(TMMNetwork) = False Then 'Radiative & convective heat exchangers have been defined
                    For I = 0 To TMMNetwork.tmmConductors.Count - 1 'for each conductor construct the heat flow array by submodel for heat exchangers
                        ' Progress goes up by at most 1 per conductor and is capped at 100. For
                        ' example, with 201 conductors, I = 2 gives 100 * 2 / 200 = 1, which is
                        ' greater than 0, so progress becomes 1.
                        If I > 1 Then
                            If (CSng(100 * I / (TMMNetwork.tmmConductors.Count - 1)) > PercentCompleteSubmodel) Then
                                PercentCompleteSubmodel += 1
                                If PercentCompleteSubmodel > 100 Then PercentCompleteSubmodel = 100
                            End If
                        End If
                        'find the 2 nodes and condinx for the conductor
                        With TMMNetwork.tmmConductors.Item(I)
                            ' A node key is the trimmed submodel name joined to the node number.
                            ' This is the same form used for the NodeSubmodelGroupNames lookup
                            ' below.
                            NodeIIndex = Temps.GetNodeIndex(.SubmodelI.Trim & .NodeI)
                            NodeJIndex = Temps.GetNodeIndex(.SubmodelJ.Trim & .NodeJ)
                            ' Math.Abs makes a negative conductor number read the same conductance
                            ' series as the positive one.
                            SubmodelIIndex = Conds.GetNodeIndex(.Submodel.Trim & Math.Abs(.CondNo))
                            ' A conductor is skipped entirely if either node or its conductance
                            ' series is missing, and it adds nothing to any level.
                            If NodeIIndex <> -1 And NodeJIndex <> -1 And SubmodelIIndex <> -1 Then
                                'find the submodel that each node belongs to
                                NodeIJIndex = BinarySearch(.SubmodelI.Trim & .NodeI, NodeSubmodelGroupNames, 0, -1, 0)
                                NodeINIndex = BinarySearch(.SubmodelJ.Trim & .NodeJ, NodeSubmodelGroupNames, 0, -1, 0)
                                ' A node found in no group is counted in the Misc row and column
                                ' at every level.
                                If NodeIJIndex <> -1 Then
                                    MajorNodeIIndex = NodeSubmodelGroupAssignments(0, NodeSubmodelGroupIndexes(NodeIJIndex))
                                    MinorNodeIIndex = NodeSubmodelGroupAssignments(1, NodeSubmodelGroupIndexes(NodeIJIndex))
                                    SubNodeIIndex = NodeSubmodelGroupAssignments(2, NodeSubmodelGroupIndexes(NodeIJIndex))
                                    Sub2NodeIIndex = NodeSubmodelGroupAssignments(3, NodeSubmodelGroupIndexes(NodeIJIndex))
                                    Sub3NodeIIndex = NodeSubmodelGroupAssignments(4, NodeSubmodelGroupIndexes(NodeIJIndex))
                                Else
                                    MajorNodeIIndex = MajorSubmodelGroupNames.GetUpperBound(0)
                                    MinorNodeIIndex = MinorSubmodelGroupNames.GetUpperBound(0)
                                    SubNodeIIndex = SubSubmodelGroupNames.GetUpperBound(0)
                                    Sub2NodeIIndex = Sub2SubmodelGroupNames.GetUpperBound(0)
                                    Sub3NodeIIndex = Sub3SubmodelGroupNames.GetUpperBound(0)
                                End If
                                If NodeINIndex <> -1 Then
                                    MajorNodeJIndex = NodeSubmodelGroupAssignments(0, NodeSubmodelGroupIndexes(NodeINIndex))
                                    MinorNodeJIndex = NodeSubmodelGroupAssignments(1, NodeSubmodelGroupIndexes(NodeINIndex))
                                    SubNodeJIndex = NodeSubmodelGroupAssignments(2, NodeSubmodelGroupIndexes(NodeINIndex))
                                    Sub2NodeJIndex = NodeSubmodelGroupAssignments(3, NodeSubmodelGroupIndexes(NodeINIndex))
                                    Sub3NodeJIndex = NodeSubmodelGroupAssignments(4, NodeSubmodelGroupIndexes(NodeINIndex))
                                Else
                                    MajorNodeJIndex = MajorSubmodelGroupNames.GetUpperBound(0)
                                    MinorNodeJIndex = MinorSubmodelGroupNames.GetUpperBound(0)
                                    SubNodeJIndex = SubSubmodelGroupNames.GetUpperBound(0)
                                    Sub2NodeJIndex = Sub2SubmodelGroupNames.GetUpperBound(0)
                                    Sub3NodeJIndex = Sub3SubmodelGroupNames.GetUpperBound(0)
                                End If
                                'get the temper from the databse for nodeI & J for the current timestep & the ZResistence for the current timestep
                                TSNum = 0
                                For j = 0 To Temps.NoTimesteps - 1
                                    If Temps.OutputTimeStepsBool(j) = True Then
                                        NodeIITemp = Temps.GetDataPoint(NodeIIndex, TSNum).ToString
                                        NodeJITemp = Temps.GetDataPoint(NodeJIndex, TSNum).ToString
                                        ' Past the end of the conductance series, the first value
                                        ' is reused for every later output step.
                                        If TSNum > Conds.NoTimesteps - 1 Then
                                            ThermalCondData = Conds.GetDataPoint(SubmodelIIndex, 0)
                                        Else
                                            ThermalCondData = Conds.GetDataPoint(SubmodelIIndex, TSNum)
                                        End If
                                        If .CondType = "L" Then 'Linear heat exchanger
                                            ' HeatFlow is positive when J is hotter than I. For
                                            ' example, G = 2, TI = 30 and TJ = 20 give -2 * 10 =
                                            ' -20, so heat leaves I.
                                            HeatFlow = -ThermalCondData * (NodeIITemp - NodeJITemp)

                                            'Heat exchanger depends on all nodes in hierarchy
                                            'MajorNodeIIndex, MinorNodeIIndex, SubNodeIIndex, Sub2NodeIIndex, Sub3NodeIIndex, MajorNodeJIndex, MinorNodeJIndex, SubNodeJIndex, Sub2NodeJIndex, Sub3NodeJIndex
                                            'actually depends only on major because minor is dependent on major, sub is dependent on minor, sub2 on sub and sub3 on sub2
                                            MajorSubmodelGroupHeatFlows(0, TSNum, MajorNodeIIndex, MajorNodeJIndex) += ThermalCondData
                                            ' Writing both [I,J] and [J,I] keeps conductance
                                            ' symmetric and heat flow antisymmetric. In the
                                            ' example above, [I,J] gets -20 and [J,I] gets +20.
                                            ' When both nodes fall in the same group, the diagonal
                                            ' gets +HeatFlow and -HeatFlow, which cancel, but the
                                            ' conductance is added twice.
                                            MajorSubmodelGroupHeatFlows(1, TSNum, MajorNodeIIndex, MajorNodeJIndex) += HeatFlow
                                            MajorSubmodelGroupHeatFlows(0, TSNum, MajorNodeJIndex, MajorNodeIIndex) += ThermalCondData
                                            MajorSubmodelGroupHeatFlows(1, TSNum, MajorNodeJIndex, MajorNodeIIndex) -= HeatFlow

                                            'Heat exchange depends only on the last in hierarchy which is minor node
                                            'MajorNodeIIndex, MinorNodeIIndex, SubNodeIIndex, Sub2NodeIIndex, Sub3NodeIIndex, MajorNodeJIndex, MinorNodeJIndex, SubNodeJIndex, Sub2NodeJIndex, Sub3NodeJIndex
                                            MinorSubmodelGroupHeatFlows(0, TSNum, MinorNodeIIndex, MinorNodeJIndex) += ThermalCondData
                                            ' The same pair of updates is repeated at each level
                                            ' using that level's group indexes, so the five arrays
                                            ' hold the same conductors totalled at different
                                            ' groupings.
                                            MinorSubmodelGroupHeatFlows(1, TSNum, MinorNodeIIndex, MinorNodeJIndex) += HeatFlow
                                            MinorSubmodelGroupHeatFlows(0, TSNum, MinorNodeJIndex, MinorNodeIIndex) += ThermalCondData
                                            MinorSubmodelGroupHeatFlows(1, TSNum, MinorNodeJIndex, MinorNodeIIndex) -= HeatFlow

                                            'Heat exchange depends only on the last in hierarchy which is sub node
                                            'MajorNodeIIndex, MinorNodeIIndex, SubNodeIIndex, Sub2NodeIIndex, Sub3NodeIIndex, MajorNodeJIndex, MinorNodeJIndex, SubNodeJIndex, Sub2NodeJIndex, Sub3NodeJIndex
                                            SubSubmodelGroupHeatFlows(0, TSNum, SubNodeIIndex, SubNodeJIndex) += ThermalCondData
                                            SubSubmodelGroupHeatFlows(1, TSNum, SubNodeIIndex, SubNodeJIndex) += HeatFlow
                                            SubSubmodelGroupHeatFlows(0, TSNum, SubNodeJIndex, SubNodeIIndex) += ThermalCondData
                                            SubSubmodelGroupHeatFlows(1, TSNum, SubNodeJIndex, SubNodeIIndex) -= HeatFlow

                                            'Heat exchange depends only on the last in hierarchy which is sub2 node
                                            'MajorNodeIIndex, MinorNodeIIndex, SubNodeIIndex, Sub2NodeIIndex, Sub3NodeIIndex, MajorNodeJIndex, MinorNodeJIndex, SubNodeJIndex, Sub2NodeJIndex, Sub3NodeJIndex
                                            Sub2SubmodelGroupHeatFlows(0, TSNum, Sub2NodeIIndex, Sub2NodeJIndex) += ThermalCondData
                                            Sub2SubmodelGroupHeatFlows(1, TSNum, Sub2NodeIIndex, Sub2NodeJIndex) += HeatFlow
                                            Sub2SubmodelGroupHeatFlows(0, TSNum, Sub2NodeJIndex, Sub2NodeIIndex) += ThermalCondData
                                            Sub2SubmodelGroupHeatFlows(1, TSNum, Sub2NodeJIndex, Sub2NodeIIndex) -= HeatFlow

                                            'Heat exchange depends only on the last in hierarchy which is sub3 node
                                            'MajorNodeIIndex, MinorNodeIIndex, SubNodeIIndex, Sub2NodeIIndex, Sub3NodeIIndex, MajorNodeJIndex, MinorNodeJIndex, SubNodeJIndex, Sub2NodeJIndex, Sub3NodeJIndex
                                            Sub3SubmodelGroupHeatFlows(0, TSNum, Sub3NodeIIndex, Sub3NodeJIndex) += ThermalCondData
                                            Sub3SubmodelGroupHeatFlows(1, TSNum, Sub3NodeIIndex, Sub3NodeJIndex) += HeatFlow
                                            Sub3SubmodelGroupHeatFlows(0, TSNum, Sub3NodeJIndex, Sub3NodeIIndex) += ThermalCondData
                                            Sub3SubmodelGroupHeatFlows(1, TSNum, Sub3NodeJIndex, Sub3NodeIIndex) -= HeatFlow

                                        ElseIf .CondType = "R" Then
                                            HeatFlow = -ThermalCondData * SigmaVal * ((NodeIITemp + Toffset) ^ 4 - (NodeJITemp + Toffset) ^ 4)

                                            'Radiative heat exchange is bidirectional and depends on all nodes in hierarchy so is identical between I & J nodes
                                            'MajorNodeIIndex, MinorNodeIIndex, SubNodeIIndex, Sub2NodeIIndex, Sub3NodeIIndex, MajorNodeJIndex, MinorNodeJIndex, SubNodeJIndex, Sub2NodeJIndex, Sub3NodeJIndex
                                            'actually depends only on major because minor is dependent on major, sub is dependent on minor, sub2 on sub and sub3 on sub2
                                            MajorSubmodelGroupHeatFlows(2, TSNum, MajorNodeIIndex, MajorNodeJIndex) += ThermalCondData
                                            MajorSubmodelGroupHeatFlows(3, TSNum, MajorNodeIIndex, MajorNodeJIndex) += HeatFlow
                                            MajorSubmodelGroupHeatFlows(2, TSNum, MajorNodeJIndex, MajorNodeIIndex) += ThermalCondData
                                            MajorSubmodelGroupHeatFlows(3, TSNum, MajorNodeJIndex, MajorNodeIIndex) -= HeatFlow

                                            'Radiative heat exchange is bidirectional and depends on all nodes in hierarchy so is identical between I & J nodes
                                            'MajorNodeIIndex, MinorNodeIIndex, SubNodeIIndex, Sub2NodeIIndex, Sub3NodeIIndex, MajorNodeJIndex, MinorNodeJIndex, SubNodeJIndex, Sub2NodeJIndex, Sub3NodeJIndex
                                            MinorSubmodelGroupHeatFlows(2, TSNum, MinorNodeIIndex, MinorNodeJIndex) += ThermalCondData
                                            MinorSubmodelGroupHeatFlows(3, TSNum, MinorNodeIIndex, MinorNodeJIndex) += HeatFlow
                                            MinorSubmodelGroupHeatFlows(2, TSNum, MinorNodeJIndex, MinorNodeIIndex) += ThermalCondData
                                            MinorSubmodelGroupHeatFlows(3, TSNum, MinorNodeJIndex, MinorNodeIIndex) -= HeatFlow

                                            'Radiative heat exchange is bidirectional and depends on all nodes in hierarchy so is identical between I & J nodes
                                            'MajorNodeIIndex, MinorNodeIIndex, SubNodeIIndex, Sub2NodeIIndex, Sub3NodeIIndex, MajorNodeJIndex, MinorNodeJIndex, SubNodeJIndex, Sub2NodeJIndex, Sub3NodeJIndex
                                            SubSubmodelGroupHeatFlows(2, TSNum, SubNodeIIndex, SubNodeJIndex) += ThermalCondData
                                            SubSubmodelGroupHeatFlows(3, TSNum, SubNodeIIndex, SubNodeJIndex) += HeatFlow
                                            SubSubmodelGroupHeatFlows(2, TSNum, SubNodeJIndex, SubNodeIIndex) += ThermalCondData
                                            SubSubmodelGroupHeatFlows(3, TSNum, SubNodeJIndex, SubNodeIIndex) -= HeatFlow

                                            'Radiative heat exchange is bidirectional and depends on all nodes in hierarchy so is identical between I & J nodes
                                            'MajorNodeIIndex, MinorNodeIIndex, SubNodeIIndex, Sub2NodeIIndex, Sub3NodeIIndex, MajorNodeJIndex, MinorNodeJIndex, SubNodeJIndex, Sub2NodeJIndex, Sub3NodeJIndex
                                            Sub2SubmodelGroupHeatFlows(2, TSNum, Sub2NodeIIndex, Sub2NodeJIndex) += ThermalCondData
                                            Sub2SubmodelGroupHeatFlows(3, TSNum, Sub2NodeIIndex, Sub2NodeJIndex) += HeatFlow
                                            Sub2SubmodelGroupHeatFlows(2, TSNum, Sub2NodeJIndex, Sub2NodeIIndex) += ThermalCondData
                                            Sub2SubmodelGroupHeatFlows(3, TSNum, Sub2NodeJIndex, Sub2NodeIIndex) -= HeatFlow

                                            'Radiative heat exchange is bidirectional and depends on all nodes in hierarchy so is identical between I & J nodes
                                            'MajorNodeIIndex, MinorNodeIIndex, SubNodeIIndex, Sub2NodeIIndex, Sub3NodeIIndex, MajorNodeJIndex, MinorNodeJIndex, SubNodeJIndex, Sub2NodeJIndex, Sub3NodeJIndex
                                            Sub3SubmodelGroupHeatFlows(2, TSNum, Sub3NodeIIndex, Sub3NodeJIndex) += ThermalCondData
                                            Sub3SubmodelGroupHeatFlows(3, TSNum, Sub3NodeIIndex, Sub3NodeJIndex) += HeatFlow
                                            Sub3SubmodelGroupHeatFlows(2, TSNum, Sub3NodeJIndex, Sub3NodeIIndex) += ThermalCondData
                                            Sub3SubmodelGroupHeatFlows(3, TSNum, Sub3NodeJIndex, Sub3NodeIIndex) -= HeatFlow

                                        ' This uses the same formula as "R" but accumulates into
                                        ' slots 4 and 5, so the two radiative kinds stay separate
                                        ' in the results.
                                        ElseIf .CondType = "Rk" Then 'Radiative heat exchanger assumes same view factor as radiation time step 
                                            HeatFlow = -ThermalCondData * SigmaVal * ((NodeIITemp + Toffset) ^ 4 - (NodeJITemp + Toffset) ^ 4)

                                            'Radiative heat exchange is bidirectional and depends on all nodes in hierarchy so is identical between I & J nodes
                                            'MajorNodeIIndex, MinorNodeIIndex, SubNodeIIndex, Sub2NodeIIndex, Sub3NodeIIndex, MajorNodeJIndex, MinorNodeJIndex, SubNodeJIndex, Sub2NodeJIndex, Sub3NodeJIndex
                                            'actually depends only on major because minor is dependent on major, sub is dependent on minor, sub2 on sub and sub3 on sub2
                                            MajorSubmodelGroupHeatFlows(4, TSNum, MajorNodeIIndex, MajorNodeJIndex) += ThermalCondData
                                            MajorSubmodelGroupHeatFlows(5, TSNum, MajorNodeIIndex, MajorNodeJIndex) += HeatFlow
                                            MajorSubmodelGroupHeatFlows(4, TSNum, MajorNodeJIndex, MajorNodeIIndex) += ThermalCondData
                                            MajorSubmodelGroupHeatFlows(5, TSNum, MajorNodeJIndex, MajorNodeIIndex) -= HeatFlow

                                            'Radiative heat exchange is bidirectional and depends on all nodes in hierarchy so is identical between I & J nodes
                                            'MajorNodeIIndex, MinorNodeIIndex, SubNodeIIndex, Sub2NodeIIndex, Sub3NodeIIndex, MajorNodeJIndex, MinorNodeJIndex, SubNodeJIndex, Sub2NodeJIndex, Sub3NodeJIndex
                                            MinorSubmodelGroupHeatFlows(4, TSNum, MinorNodeIIndex, MinorNodeJIndex) += ThermalCondData
                                            MinorSubmodelGroupHeatFlows(5, TSNum, MinorNodeIIndex, MinorNodeJIndex) += HeatFlow
                                            MinorSubmodelGroupHeatFlows(4, TSNum, MinorNodeJIndex, MinorNodeIIndex) += ThermalCondData
                                            MinorSubmodelGroupHeatFlows(5, TSNum, MinorNodeJIndex, MinorNodeIIndex) -= HeatFlow

                                            'Radiative heat exchange is bidirectional and depends on all nodes in hierarchy so is identical between I & J nodes
                                            'MajorNodeIIndex, MinorNodeIIndex, SubNodeIIndex, Sub2NodeIIndex, Sub3NodeIIndex, MajorNodeJIndex, MinorNodeJIndex, SubNodeJIndex, Sub2NodeJIndex, Sub3NodeJIndex
                                            SubSubmodelGroupHeatFlows(4, TSNum, SubNodeIIndex, SubNodeJIndex) += ThermalCondData
                                            SubSubmodelGroupHeatFlows(5, TSNum, SubNodeIIndex, SubNodeJIndex) += HeatFlow
                                            SubSubmodelGroupHeatFlows(4, TSNum, SubNodeJIndex, SubNodeIIndex) += ThermalCondData
                                            SubSubmodelGroupHeatFlows(5, TSNum, SubNodeJIndex, SubNodeIIndex) -= HeatFlow

                                            'Radiative heat exchange is bidirectional and depends on all nodes in hierarchy so is identical between I & J nodes
                                            'MajorNodeIIndex, MinorNodeIIndex, SubNodeIIndex, Sub2NodeIIndex, Sub3NodeIIndex, MajorNodeJIndex, MinorNodeJIndex, SubNodeJIndex, Sub2NodeJIndex, Sub3NodeJIndex
                                            Sub2SubmodelGroupHeatFlows(4, TSNum, Sub2NodeIIndex, Sub2NodeJIndex) += ThermalCondData
                                            Sub2SubmodelGroupHeatFlows(5, TSNum, Sub2NodeIIndex, Sub2NodeJIndex) += HeatFlow
                                            Sub2SubmodelGroupHeatFlows(4, TSNum, Sub2NodeJIndex, Sub2NodeIIndex) += ThermalCondData
                                            Sub2SubmodelGroupHeatFlows(5, TSNum, Sub2NodeJIndex, Sub2NodeIIndex) -= HeatFlow

                                            'Radiative heat exchange is bidirectional and depends on all nodes in hierarchy so is identical between I & J nodes
                                            'MajorNodeIIndex, MinorNodeIIndex, SubNodeIIndex, Sub2NodeIIndex, Sub3NodeIIndex, MajorNodeJIndex, MinorNodeJIndex, SubNodeJIndex, Sub2NodeJIndex, Sub3NodeJIndex
                                            Sub3SubmodelGroupHeatFlows(4, TSNum, Sub3NodeIIndex, Sub3NodeJIndex) += ThermalCondData
                                            Sub3SubmodelGroupHeatFlows(5, TSNum, Sub3NodeIIndex, Sub3NodeJIndex) += HeatFlow
                                            Sub3SubmodelGroupHeatFlows(4, TSNum, Sub3NodeJIndex, Sub3NodeIIndex) += ThermalCondData
                                            Sub3SubmodelGroupHeatFlows(5, TSNum, Sub3NodeJIndex, Sub3NodeIIndex) -= HeatFlow
                                        End If
                                        ' TSNum advances only after an output step has been
                                        ' written, so it stays in step with the flagged steps.
                                        TSNum = TSNum + 1
                                    End If
                                Next j
                            End If
                        End With 'tmmConductors.Item(I)
                    Next I
                End If
                ' This is reached only if no runtime error occurred, so the log shows whether the
                ' pass finished.
                If IsNothing(CoverLogStream) = False Then
                    CoverLogStream.WriteLine("Completed Making BHF Submodel HeatFlows")
                    CoverLogStream.Flush()
                End If

                Exit Sub

TryError:
                If Debugger.IsAttached Then Stop
            End Sub

        End Class 'tarpBinaryHeatMap

    End Class 'tarpBinaryHeatMapCollection

End Class
'tarpSession
