' Builds group-to-group conductance and heat flow matrices for a binary heat map at five nested
' grouping levels, using a thermal network's conductors and time-series node temperatures.
' MakeGroupHeatFlows works in three stages. It first collects and sorts the group names for each
' level from Temps.LocalGroups and appends a Misc catch-all. It then records which group each
' grouped node belongs to at every level. Last, it walks the conductors, looks up the groups of
' both end nodes and accumulates conductance and heat flow for each output time step. The name
' arrays, the NodeGroup arrays and the five heat flow arrays are members shared by the stages, and
' each stage reads what the stage before it filled in.
Option Strict Off
Option Explicit On

Partial Public Class tarpSession
    Inherits System.Windows.Forms.Control

    Partial Public Class tarpBinaryHeatMapCollection
        Inherits System.Collections.CollectionBase

        Partial Public Class tarpBinaryHeatMap

            ''' <summary>
            ''' Fills MajorGroupHeatFlows through Sub3GroupHeatFlows so that entry (layer, step, a,
            ''' b) holds the total of the conductors between group a and group b. Layers 0 and 1
            ''' hold linear conductance and heat flow, layers 2 and 3 hold "R" conductors, and
            ''' layers 4 and 5 hold "Rk" conductors. Temps, Conds and TMMNetwork must already be
            ''' loaded, because every stage reads them.
            ''' </summary>
            Public Sub MakeGroupHeatFlows()
                'Makes group variable heat flows for all levels of grouping according to the names and thermal groups defined in the 
                'HeatMapGroups data structure

                Dim ThisCond As ThermalModel.tmmConductorsCollection.tmmConductor
                Dim CondIndex As Integer, CondDataIndex As Integer, NodeIIndex As Integer, NodeJIndex As Integer
                Dim Leaf1 As Integer, Leaf2 As Integer
                Dim Branch1 As Integer, Branch2 As Integer
                Dim MajorGroup1 As Integer, MajorGroup2 As Integer
                Dim MinorGroup1 As Integer, MinorGroup2 As Integer
                Dim SubGroup1 As Integer, SubGroup2 As Integer
                Dim Sub2Group1 As Integer, Sub2Group2 As Integer
                Dim Sub3Group1 As Integer, Sub3Group2 As Integer
                Dim RowSum As Single
                Dim TNodeI As Single, TNodeJ As Single
                Dim NodeGroup1 As Integer, NodeGroup2 As Integer
                Dim GroupNo As Integer, GroupIndex As Integer
                Dim TimeStepIndex As Integer, j As Integer, i As Integer
                Dim OutputStepIndex As Integer
                Dim CondRValue As Single
                Dim TotalHeatFlow As Single
                Dim ResetGroupAssignments As Integer
                Dim ThisSubModel As String

                ' Progress starts at zero here and rises only inside the conductor loop below, at
                ' most one point per conductor.
                PercentCompleteGroup = 0

                ' Logging is optional and happens only when a stream is open; flushing makes the
                ' entry appear even if a later step throws.
                If Not IsNothing(CoverLogStream) Then
                    CoverLogStream.WriteLine("Making BHF Group HeatFlows")
                    CoverLogStream.Flush()
                End If

                ' Each counter is the next free slot in its level's name list. After the first
                ' pass it equals the number of real names at that level, which is also where Misc
                ' is stored.
                Dim MajorGrpIndex As Integer = 0
                Dim MinorGrpIndex As Integer = 0
                Dim SubGrpIndex As Integer = 0
                Dim Sub2GrpIndex As Integer = 0
                Dim Sub3GrpIndex As Integer = 0

                Dim ThisGroupCollection As New tarpGroupCollection
                ThisGroupCollection = Temps.LocalGroups
                With Me 'tarpBinaryHeatMap
                    ' Count+1 slots are always enough. For any one level, a group adds its name at
                    ' most once: either as its own level in the first Select or as a copy into a
                    ' deeper level, never both. That gives at most Count names plus one Misc.
                    ReDim MajorGroupNames(ThisGroupCollection.Count)
                    ReDim MinorGroupNames(ThisGroupCollection.Count)
                    ReDim SubGroupNames(ThisGroupCollection.Count)
                    ReDim Sub2GroupNames(ThisGroupCollection.Count)
                    ReDim Sub3GroupNames(ThisGroupCollection.Count)
                    ' First pass: register every group's name in the level lists without resolving
                    ' any nodes yet.
                    For GroupIndex = 0 To ThisGroupCollection.Count - 1
                        'Find the group number for this level of group (itself) and set the name
                        Select Case ThisGroupCollection.Item(GroupIndex).GroupLevel
                            ' The group's own level picks the list that gets its name. A level
                            ' outside 1 to 5 adds nothing here.
                            Case 1
                                MajorGroupNames(MajorGrpIndex) = ThisGroupCollection.Item(GroupIndex).GroupName
                                MajorGrpIndex = MajorGrpIndex + 1
                            Case 2
                                MinorGroupNames(MinorGrpIndex) = ThisGroupCollection.Item(GroupIndex).GroupName
                                MinorGrpIndex = MinorGrpIndex + 1
                            Case 3
                                SubGroupNames(SubGrpIndex) = ThisGroupCollection.Item(GroupIndex).GroupName
                                SubGrpIndex = SubGrpIndex + 1
                            Case 4
                                Sub2GroupNames(Sub2GrpIndex) = ThisGroupCollection.Item(GroupIndex).GroupName
                                Sub2GrpIndex = Sub2GrpIndex + 1
                            Case 5
                                Sub3GroupNames(Sub3GrpIndex) = ThisGroupCollection.Item(GroupIndex).GroupName
                                Sub3GrpIndex = Sub3GrpIndex + 1
                        End Select


                        'Also find all the groups above it
                        If ThisGroupCollection.Item(GroupIndex).NodesInGroup.GetUpperBound(0) > 0 Then
                            ' A group with nodes also has its name copied into every deeper level
                            ' list. Its nodes then have a column at each level even where no finer
                            ' group exists. For example, a level 2 group "X" lands in the Minor,
                            ' Sub, Sub2 and Sub3 lists. NodesInGroup is read from index 1, so an
                            ' upper bound above 0 means at least one node.
                            For GroupNo = ThisGroupCollection.Item(GroupIndex).GroupLevel + 1 To 5
                                Select Case GroupNo
                                    Case 1
                                        MajorGroupNames(MajorGrpIndex) = ThisGroupCollection.Item(GroupIndex).GroupName
                                        MajorGrpIndex = MajorGrpIndex + 1
                                    Case 2
                                        MinorGroupNames(MinorGrpIndex) = ThisGroupCollection.Item(GroupIndex).GroupName
                                        MinorGrpIndex = MinorGrpIndex + 1
                                    Case 3
                                        SubGroupNames(SubGrpIndex) = ThisGroupCollection.Item(GroupIndex).GroupName
                                        SubGrpIndex = SubGrpIndex + 1
                                    Case 4
                                        Sub2GroupNames(Sub2GrpIndex) = ThisGroupCollection.Item(GroupIndex).GroupName
                                        Sub2GrpIndex = Sub2GrpIndex + 1
                                    Case 5
                                        Sub3GroupNames(Sub3GrpIndex) = ThisGroupCollection.Item(GroupIndex).GroupName
                                        Sub3GrpIndex = Sub3GrpIndex + 1
                                End Select
                            Next GroupNo
                        End If
                    Next
                    'Add one more group Misc for all nodes that are not included in one of the other groups
                    MajorGroupNames(MajorGrpIndex) = "Misc"
                    ' Misc is written at each counter, which is one past the last real name, so it
                    ' becomes the final element of every list.
                    MinorGroupNames(MinorGrpIndex) = "Misc"
                    SubGroupNames(SubGrpIndex) = "Misc"
                    Sub2GroupNames(Sub2GrpIndex) = "Misc"
                    Sub3GroupNames(Sub3GrpIndex) = "Misc"

                    ' Trimming to the counter makes GetUpperBound(0) equal the Misc index, which
                    ' the later code uses as the fallback group index.
                    ReDim Preserve MajorGroupNames(MajorGrpIndex)
                    ReDim Preserve MinorGroupNames(MinorGrpIndex)
                    ReDim Preserve SubGroupNames(SubGrpIndex)
                    ReDim Preserve Sub2GroupNames(Sub2GrpIndex)
                    ReDim Preserve Sub3GroupNames(Sub3GrpIndex)
                    ' With no level-1 group, only Misc exists. The method stops before the heat
                    ' flow arrays are reallocated, so they keep whatever this call found in them.
                    If MajorGrpIndex = 0 Then Exit Sub

                    'Sort the Groups so the NodeGroupList is in alphabetical order
                    QuickSort(MajorGroupNames, 0, MajorGroupNames.GetUpperBound(0) - 1, True, CompareOptions.LongThenString, "tarpBinaryHeatMap.MakeGroupHeatFlows")
                    QuickSort(MinorGroupNames, 0, MinorGroupNames.GetUpperBound(0) - 1, True, CompareOptions.LongThenString, "tarpBinaryHeatMap.MakeGroupHeatFlows")
                    QuickSort(SubGroupNames, 0, SubGroupNames.GetUpperBound(0) - 1, True, CompareOptions.LongThenString, "tarpBinaryHeatMap.MakeGroupHeatFlows")
                    QuickSort(Sub2GroupNames, 0, Sub2GroupNames.GetUpperBound(0) - 1, True, CompareOptions.LongThenString, "tarpBinaryHeatMap.MakeGroupHeatFlows")
                    QuickSort(Sub3GroupNames, 0, Sub3GroupNames.GetUpperBound(0) - 1, True, CompareOptions.LongThenString, "tarpBinaryHeatMap.MakeGroupHeatFlows")

                    ' The dimensions are layer (0 to 5), output step, source group and destination
                    ' group. Each matrix is square and includes the Misc row and column. With
                    ' three major names plus Misc, MajorGrpIndex is 3, giving a 4 by 4 matrix for
                    ' each layer and step.
                    ReDim MajorGroupHeatFlows(5, Temps.NoTimesteps - 1, MajorGrpIndex, MajorGrpIndex)
                    ReDim MinorGroupHeatFlows(5, Temps.NoTimesteps - 1, MinorGrpIndex, MinorGrpIndex)
                    ReDim SubGroupHeatFlows(5, Temps.NoTimesteps - 1, SubGrpIndex, SubGrpIndex)
                    ReDim Sub2GroupHeatFlows(5, Temps.NoTimesteps - 1, Sub2GrpIndex, Sub2GrpIndex)
                    ReDim Sub3GroupHeatFlows(5, Temps.NoTimesteps - 1, Sub3GrpIndex, Sub3GrpIndex)
                    ' Node entries start with room for 1000 and grow in steps of 1000. The node
                    ' index is the last dimension because ReDim Preserve can only resize the last
                    ' dimension.
                    ReDim NodeGroupAssignments(4, 1000)
                    ReDim NodeGroupNames(1000)
                    ReDim NodeGroupIndexes(1000)

                    'Next make the node group indexes by taking each of the names and converting to the corresponding node number from the tarpTemps class 
                    j = 0
                    ' Second pass: for each group with nodes, find its index in all five sorted
                    ' lists, then stamp those indexes onto each of its nodes.
                    For GroupIndex = 0 To ThisGroupCollection.Count - 1
                        If ThisGroupCollection.Item(GroupIndex).NodesInGroup.GetUpperBound(0) > 0 Then
                            Select Case ThisGroupCollection.Item(GroupIndex).GroupLevel
                                Case 1
                                    ' A level 1 group's own name was copied into every deeper list
                                    ' by the first pass, so the same name is searched at all five
                                    ' levels. Each search covers only the sorted part, leaving out
                                    ' Misc. A result of -1 means the name was not found.
                                    MajorGrpIndex = BinarySearch(ThisGroupCollection.Item(GroupIndex).GroupName, MajorGroupNames, 0, -1, MajorGroupNames.GetUpperBound(0) - 1)
                                    MinorGrpIndex = BinarySearch(ThisGroupCollection.Item(GroupIndex).GroupName, MinorGroupNames, 0, -1, MinorGroupNames.GetUpperBound(0) - 1)
                                    SubGrpIndex = BinarySearch(ThisGroupCollection.Item(GroupIndex).GroupName, SubGroupNames, 0, -1, SubGroupNames.GetUpperBound(0) - 1)
                                    Sub2GrpIndex = BinarySearch(ThisGroupCollection.Item(GroupIndex).GroupName, Sub2GroupNames, 0, -1, Sub2GroupNames.GetUpperBound(0) - 1)
                                    Sub3GrpIndex = BinarySearch(ThisGroupCollection.Item(GroupIndex).GroupName, Sub3GroupNames, 0, -1, Sub3GroupNames.GetUpperBound(0) - 1)
                                Case 2
                                    ' At deeper levels, the shallower indexes come from ancestors.
                                    ' Item is indexed by the ParentGroup name, so each extra
                                    ' Item(...).ParentGroup climbs one level.
                                    MajorGrpIndex = BinarySearch(ThisGroupCollection.Item(GroupIndex).ParentGroup, MajorGroupNames, 0, -1, MajorGroupNames.GetUpperBound(0) - 1)
                                    MinorGrpIndex = BinarySearch(ThisGroupCollection.Item(GroupIndex).GroupName, MinorGroupNames, 0, -1, MinorGroupNames.GetUpperBound(0) - 1)
                                    SubGrpIndex = BinarySearch(ThisGroupCollection.Item(GroupIndex).GroupName, SubGroupNames, 0, -1, SubGroupNames.GetUpperBound(0) - 1)
                                    Sub2GrpIndex = BinarySearch(ThisGroupCollection.Item(GroupIndex).GroupName, Sub2GroupNames, 0, -1, Sub2GroupNames.GetUpperBound(0) - 1)
                                    Sub3GrpIndex = BinarySearch(ThisGroupCollection.Item(GroupIndex).GroupName, Sub3GroupNames, 0, -1, Sub3GroupNames.GetUpperBound(0) - 1)
                                Case 3
                                    ' For a level 3 group, the major group is the grandparent and
                                    ' the minor group is the parent. Its own name fills level 3
                                    ' and the two copied deeper levels.
                                    MajorGrpIndex = BinarySearch(ThisGroupCollection.Item(ThisGroupCollection.Item(GroupIndex).ParentGroup).ParentGroup, MajorGroupNames, 0, -1, MajorGroupNames.GetUpperBound(0) - 1)
                                    MinorGrpIndex = BinarySearch(ThisGroupCollection.Item(GroupIndex).ParentGroup, MinorGroupNames, 0, -1, MinorGroupNames.GetUpperBound(0) - 1)
                                    SubGrpIndex = BinarySearch(ThisGroupCollection.Item(GroupIndex).GroupName, SubGroupNames, 0, -1, SubGroupNames.GetUpperBound(0) - 1)
                                    Sub2GrpIndex = BinarySearch(ThisGroupCollection.Item(GroupIndex).GroupName, Sub2GroupNames, 0, -1, Sub2GroupNames.GetUpperBound(0) - 1)
                                    Sub3GrpIndex = BinarySearch(ThisGroupCollection.Item(GroupIndex).GroupName, Sub3GroupNames, 0, -1, Sub3GroupNames.GetUpperBound(0) - 1)
                                Case 4
                                    MajorGrpIndex = BinarySearch(ThisGroupCollection.Item(ThisGroupCollection.Item(ThisGroupCollection.Item(GroupIndex).ParentGroup).ParentGroup).ParentGroup, MajorGroupNames, 0, -1, MajorGroupNames.GetUpperBound(0) - 1)
                                    MinorGrpIndex = BinarySearch(ThisGroupCollection.Item(ThisGroupCollection.Item(GroupIndex).ParentGroup).ParentGroup, MinorGroupNames, 0, -1, MinorGroupNames.GetUpperBound(0) - 1)
                                    SubGrpIndex = BinarySearch(ThisGroupCollection.Item(GroupIndex).ParentGroup, SubGroupNames, 0, -1, SubGroupNames.GetUpperBound(0) - 1)
                                    Sub2GrpIndex = BinarySearch(ThisGroupCollection.Item(GroupIndex).GroupName, Sub2GroupNames, 0, -1, Sub2GroupNames.GetUpperBound(0) - 1)
                                    Sub3GrpIndex = BinarySearch(ThisGroupCollection.Item(GroupIndex).GroupName, Sub3GroupNames, 0, -1, Sub3GroupNames.GetUpperBound(0) - 1)
                                Case 5
                                    ' For a level 5 group, the chain climbs four parents to reach
                                    ' its level-1 ancestor. Only level 5 uses the group's own
                                    ' name.
                                    MajorGrpIndex = BinarySearch(ThisGroupCollection.Item(ThisGroupCollection.Item(ThisGroupCollection.Item(ThisGroupCollection.Item(GroupIndex).ParentGroup).ParentGroup).ParentGroup).ParentGroup, MajorGroupNames, 0, -1, MajorGroupNames.GetUpperBound(0) - 1)
                                    MinorGrpIndex = BinarySearch(ThisGroupCollection.Item(ThisGroupCollection.Item(ThisGroupCollection.Item(GroupIndex).ParentGroup).ParentGroup).ParentGroup, MinorGroupNames, 0, -1, MinorGroupNames.GetUpperBound(0) - 1)
                                    SubGrpIndex = BinarySearch(ThisGroupCollection.Item(ThisGroupCollection.Item(GroupIndex).ParentGroup).ParentGroup, SubGroupNames, 0, -1, SubGroupNames.GetUpperBound(0) - 1)
                                    Sub2GrpIndex = BinarySearch(ThisGroupCollection.Item(GroupIndex).ParentGroup, Sub2GroupNames, 0, -1, Sub2GroupNames.GetUpperBound(0) - 1)
                                    Sub3GrpIndex = BinarySearch(ThisGroupCollection.Item(GroupIndex).GroupName, Sub3GroupNames, 0, -1, Sub3GroupNames.GetUpperBound(0) - 1)

                            End Select

                        End If
                        ' Each node of the group gets one column. Index 0 of NodesInGroup is
                        ' skipped, matching the > 0 test above.
                        For NodeIIndex = 1 To ThisGroupCollection.Item(GroupIndex).NodesInGroup.GetUpperBound(0)
                            ' Only the major lookup is checked. If it failed, all five levels of
                            ' this node point at the Misc entry, which is the last index of each
                            ' list.
                            If MajorGrpIndex = -1 Then
                                NodeGroupAssignments(0, j) = MajorGroupNames.GetUpperBound(0)
                                NodeGroupAssignments(1, j) = MinorGroupNames.GetUpperBound(0)
                                NodeGroupAssignments(2, j) = SubGroupNames.GetUpperBound(0)
                                NodeGroupAssignments(3, j) = Sub2GroupNames.GetUpperBound(0)
                                NodeGroupAssignments(4, j) = Sub3GroupNames.GetUpperBound(0)

                                ' NodeGroupIndexes(j) = j records the column before sorting, so
                                ' the sort below can carry it along with the name.
                                NodeGroupNames(j) = ThisGroupCollection.Item(GroupIndex).NodesInGroup(NodeIIndex)
                                NodeGroupIndexes(j) = j
                            Else
                                NodeGroupAssignments(0, j) = MajorGrpIndex
                                NodeGroupAssignments(1, j) = MinorGrpIndex
                                NodeGroupAssignments(2, j) = SubGrpIndex
                                NodeGroupAssignments(3, j) = Sub2GrpIndex
                                NodeGroupAssignments(4, j) = Sub3GrpIndex

                                NodeGroupNames(j) = ThisGroupCollection.Item(GroupIndex).NodesInGroup(NodeIIndex)
                                NodeGroupIndexes(j) = j
                            End If
                            j = j + 1

                            ' When j runs past capacity, all three node arrays grow together so
                            ' their indexes stay aligned.
                            If j > NodeGroupAssignments.GetUpperBound(1) Then
                                ReDim Preserve NodeGroupAssignments(4, j + 1000), NodeGroupNames(j + 1000), NodeGroupIndexes(j + 1000)
                            End If
                        Next NodeIIndex
                    Next GroupIndex
                End With 'tarpBinaryHeatMap

                'Remove the extra indexes for the NodeGroupNames array
                ReDim Preserve NodeGroupAssignments(4, j - 1)
                'now sort the NodeGroup Indexes by the Node group names
                Dim Dummy1 As Object = Nothing, Dummy2 As Object = Nothing, Dummy3 As Object = Nothing
                ' NodeGroupIndexes is reordered alongside the names, so after sorting it still
                ' points at the right assignment column. For example, names {"B1","A7"} with
                ' indexes {0,1} become {"A7","B1"} with {1,0}. A lookup of "A7" then gives leaf 0,
                ' and NodeGroupIndexes(0) = 1 gives assignment column 1.
                QuickSort(NodeGroupNames, 0, NodeGroupNames.GetUpperBound(0), True, CompareOptions.LongThenString, NodeGroupIndexes, Dummy1, Dummy2, Dummy3, -1, False, "tarpBinaryHeatMap.MakeGroupHeatFlows")

                'these values should be passed into this routine to make a HeatFlowMapCollection
                Dim Conductors(14) As String
                Conductors(0) = "L"
                Conductors(1) = "L"
                Conductors(2) = "L"
                Conductors(3) = "L"
                Conductors(4) = "L"
                Conductors(5) = "R"
                Conductors(6) = "R"
                Conductors(7) = "R"
                Conductors(8) = "R"
                Conductors(9) = "R"
                Conductors(10) = "Rk"
                Conductors(11) = "Rk"
                Conductors(12) = "Rk"
                Conductors(13) = "Rk"
                Conductors(14) = "Rk"

                'determine the keyword and set of ylists to be supplied to the heat flow map
                If Not IsNothing(TMMNetwork) Then
                    ' Third pass: each conductor adds its conductance and heat flow between the
                    ' groups of its two end nodes.
                    For CondIndex = 0 To TMMNetwork.tmmConductors.Count - 1

                        ' The percentage climbs by at most one per conductor until it catches up
                        ' with CondIndex*100/(Count-1), and it is capped at 100. The CondIndex > 1
                        ' check with AndAlso also keeps a network of one conductor from dividing
                        ' by zero.
                        If CondIndex > 1 AndAlso
                            CSng((CondIndex * 100) / (TMMNetwork.tmmConductors.Count - 1)) > PercentCompleteGroup Then
                            PercentCompleteGroup += 1
                            If PercentCompleteGroup > 100 Then PercentCompleteGroup = 100
                        End If

                        ' The conductor supplies the submodel and node IDs of both ends plus its
                        ' own submodel, number and type.
                        ThisCond = TMMNetwork.tmmConductors.Item(CondIndex)

                        'Fond the node numbers of the nodes connected to the current conductor and the conductor number
                        NodeIIndex = Temps.GetNodeIndex(ThisCond.SubmodelI.Trim & ThisCond.NodeI)
                        NodeJIndex = Temps.GetNodeIndex(ThisCond.SubmodelJ.Trim & ThisCond.NodeJ)
                        ' Conductor data is keyed by its trimmed submodel and the absolute
                        ' conductor number, so a negative CondNo looks up the same row as its
                        ' positive value.
                        CondDataIndex = Conds.GetNodeIndex(ThisCond.Submodel.Trim & Math.Abs(ThisCond.CondNo))

                        ' A conductor is skipped entirely when either node's temperatures or its
                        ' own values are missing, and it then adds nothing to any matrix.
                        If NodeIIndex <> -1 And NodeJIndex <> -1 And CondDataIndex <> -1 Then

                            ' This builds the same trimmed-submodel-plus-node key that the group
                            ' node names are matched against.
                            ThisSubModel = ThisCond.SubmodelI.Trim & ThisCond.NodeI
                            ' Leaf is a position in the sorted NodeGroupNames. It goes through
                            ' NodeGroupIndexes to reach the matching column of
                            ' NodeGroupAssignments.
                            Leaf1 = BinarySearch(ThisSubModel, NodeGroupNames, 0, -1, 0)
                            'If it is -1 then just set all the branches and groupings to the Misc. group.
                            '   Keep in mind that if the only node in this conductor is the Misc group it will have already found it...
                            ThisSubModel = ThisCond.SubmodelJ.Trim & ThisCond.NodeJ
                            Leaf2 = BinarySearch(ThisSubModel, NodeGroupNames, 0, -1, 0)

                            ' A found node takes its five level indexes from its assignment
                            ' column. Branch is the major group index. A node in no group falls to
                            ' the Misc index at every level.
                            If Leaf1 <> -1 Then
                                Branch1 = NodeGroupAssignments(0, NodeGroupIndexes(Leaf1))
                                MinorGroup1 = NodeGroupAssignments(1, NodeGroupIndexes(Leaf1))
                                SubGroup1 = NodeGroupAssignments(2, NodeGroupIndexes(Leaf1))
                                Sub2Group1 = NodeGroupAssignments(3, NodeGroupIndexes(Leaf1))
                                Sub3Group1 = NodeGroupAssignments(4, NodeGroupIndexes(Leaf1))
                            Else
                                'append new branch to the majorGroup index
                                Branch1 = MajorGroupNames.GetUpperBound(0)

                                MinorGroup1 = MinorGroupNames.GetUpperBound(0)
                                SubGroup1 = SubGroupNames.GetUpperBound(0)
                                Sub2Group1 = Sub2GroupNames.GetUpperBound(0)
                                Sub3Group1 = Sub3GroupNames.GetUpperBound(0)

                            End If
                            If Leaf2 <> -1 Then
                                Branch2 = NodeGroupAssignments(0, NodeGroupIndexes(Leaf2))
                                MinorGroup2 = NodeGroupAssignments(1, NodeGroupIndexes(Leaf2))
                                SubGroup2 = NodeGroupAssignments(2, NodeGroupIndexes(Leaf2))
                                Sub2Group2 = NodeGroupAssignments(3, NodeGroupIndexes(Leaf2))
                                Sub3Group2 = NodeGroupAssignments(4, NodeGroupIndexes(Leaf2))
                            Else
                                'append new branch to the majorGroup index
                                Branch2 = MajorGroupNames.GetUpperBound(0)

                                MinorGroup2 = MinorGroupNames.GetUpperBound(0)
                                SubGroup2 = SubGroupNames.GetUpperBound(0)
                                Sub2Group2 = Sub2GroupNames.GetUpperBound(0)
                                Sub3Group2 = Sub3GroupNames.GetUpperBound(0)
                            End If
                            If (MinorGroupNames(MinorGroup1) = "AMS" And MinorGroupNames(MinorGroup2) = "RAD_FPA_MLI") _
                                OrElse (MinorGroupNames(MinorGroup2) = "AMS" And MinorGroupNames(MinorGroup1) = "RAD_FPA_MLI") _
                                Then ResetGroupAssignments = 1

                            ' Only flagged steps are stored, packed from index 0. For flags {True,
                            ' False, True}, steps 0 and 2 go to slots 0 and 1. The second
                            ' dimension of size NoTimesteps is therefore always large enough.
                            OutputStepIndex = 0
                            For TimeStepIndex = 0 To Temps.NoTimesteps - 1
                                If Temps.OutputTimeStepsBool(TimeStepIndex) Then
                                    ' GetDataPoint's value is turned into a Single by way of its
                                    ' string form.
                                    TNodeI = CSng(Temps.GetDataPoint(NodeIIndex, TimeStepIndex).ToString)
                                    TNodeJ = CSng(Temps.GetDataPoint(NodeJIndex, TimeStepIndex).ToString)

                                    ' When the temperature series has more steps than the
                                    ' conductor series, every step past the end uses the
                                    ' conductor's value at step 0. A constant conductor stored as
                                    ' a single step therefore applies at all times.
                                    If TimeStepIndex >= Conds.NoTimesteps Then
                                        CondRValue = Conds.GetDataPoint(CondDataIndex, 0)
                                    Else
                                        CondRValue = Conds.GetDataPoint(CondDataIndex, TimeStepIndex)
                                    End If


                                    ' Linear heat flow is -G*(TI-TJ). For example, G=2, TI=300 and
                                    ' TJ=290 give -20, so cell (g1,g2) gets -20 and (g2,g1) gets
                                    ' +20. The heat layer is thus antisymmetric, and a cell is
                                    ' positive when the second-named group is hotter.
                                    If ThisCond.CondType = "L" Then
                                        TotalHeatFlow = -CondRValue * (TNodeI - TNodeJ)
                                        ' Conductance is added to both cells, so its layer is
                                        ' symmetric. When both ends share a group, the heat flow
                                        ' at the diagonal cancels to zero while the conductance is
                                        ' counted twice.
                                        MajorGroupHeatFlows(0, OutputStepIndex, Branch1, Branch2) += CondRValue
                                        MajorGroupHeatFlows(1, OutputStepIndex, Branch1, Branch2) += TotalHeatFlow
                                        MajorGroupHeatFlows(0, OutputStepIndex, Branch2, Branch1) += CondRValue
                                        MajorGroupHeatFlows(1, OutputStepIndex, Branch2, Branch1) -= TotalHeatFlow

                                        MinorGroupHeatFlows(0, OutputStepIndex, MinorGroup1, MinorGroup2) += CondRValue
                                        MinorGroupHeatFlows(1, OutputStepIndex, MinorGroup1, MinorGroup2) += TotalHeatFlow
                                        MinorGroupHeatFlows(0, OutputStepIndex, MinorGroup2, MinorGroup1) += CondRValue
                                        MinorGroupHeatFlows(1, OutputStepIndex, MinorGroup2, MinorGroup1) -= TotalHeatFlow

                                        SubGroupHeatFlows(0, OutputStepIndex, SubGroup1, SubGroup2) += CondRValue
                                        SubGroupHeatFlows(1, OutputStepIndex, SubGroup1, SubGroup2) += TotalHeatFlow
                                        SubGroupHeatFlows(0, OutputStepIndex, SubGroup2, SubGroup1) += CondRValue
                                        SubGroupHeatFlows(1, OutputStepIndex, SubGroup2, SubGroup1) -= TotalHeatFlow

                                        Sub2GroupHeatFlows(0, OutputStepIndex, Sub2Group1, Sub2Group2) += CondRValue
                                        Sub2GroupHeatFlows(1, OutputStepIndex, Sub2Group1, Sub2Group2) += TotalHeatFlow
                                        Sub2GroupHeatFlows(0, OutputStepIndex, Sub2Group2, Sub2Group1) += CondRValue
                                        Sub2GroupHeatFlows(1, OutputStepIndex, Sub2Group2, Sub2Group1) -= TotalHeatFlow

                                        Sub3GroupHeatFlows(0, OutputStepIndex, Sub3Group1, Sub3Group2) += CondRValue
                                        Sub3GroupHeatFlows(1, OutputStepIndex, Sub3Group1, Sub3Group2) += TotalHeatFlow
                                        Sub3GroupHeatFlows(0, OutputStepIndex, Sub3Group2, Sub3Group1) += CondRValue
                                        Sub3GroupHeatFlows(1, OutputStepIndex, Sub3Group2, Sub3Group1) -= TotalHeatFlow

                                    ElseIf ThisCond.CondType = "R" Then
                                        ' Radiation uses the fourth-power difference of the
                                        ' temperatures, each shifted by Toffset first, scaled by
                                        ' SigmaVal and the conductor value. The sign convention
                                        ' and the symmetric and antisymmetric updates are the same
                                        ' as in the linear case, using layers 2 and 3.
                                        TotalHeatFlow = -CondRValue * SigmaVal * ((TNodeI + Toffset) ^ 4 - (TNodeJ + Toffset) ^ 4)
                                        MajorGroupHeatFlows(2, OutputStepIndex, Branch1, Branch2) += CondRValue
                                        MajorGroupHeatFlows(3, OutputStepIndex, Branch1, Branch2) += TotalHeatFlow
                                        MajorGroupHeatFlows(2, OutputStepIndex, Branch2, Branch1) += CondRValue
                                        MajorGroupHeatFlows(3, OutputStepIndex, Branch2, Branch1) -= TotalHeatFlow

                                        MinorGroupHeatFlows(2, OutputStepIndex, MinorGroup1, MinorGroup2) += CondRValue
                                        MinorGroupHeatFlows(3, OutputStepIndex, MinorGroup1, MinorGroup2) += TotalHeatFlow
                                        MinorGroupHeatFlows(2, OutputStepIndex, MinorGroup2, MinorGroup1) += CondRValue
                                        MinorGroupHeatFlows(3, OutputStepIndex, MinorGroup2, MinorGroup1) -= TotalHeatFlow

                                        SubGroupHeatFlows(2, OutputStepIndex, SubGroup1, SubGroup2) += CondRValue
                                        SubGroupHeatFlows(3, OutputStepIndex, SubGroup1, SubGroup2) += TotalHeatFlow
                                        SubGroupHeatFlows(2, OutputStepIndex, SubGroup2, SubGroup1) += CondRValue
                                        SubGroupHeatFlows(3, OutputStepIndex, SubGroup2, SubGroup1) -= TotalHeatFlow

                                        Sub2GroupHeatFlows(2, OutputStepIndex, Sub2Group1, Sub2Group2) += CondRValue
                                        Sub2GroupHeatFlows(3, OutputStepIndex, Sub2Group1, Sub2Group2) += TotalHeatFlow
                                        Sub2GroupHeatFlows(2, OutputStepIndex, Sub2Group2, Sub2Group1) += CondRValue
                                        Sub2GroupHeatFlows(3, OutputStepIndex, Sub2Group2, Sub2Group1) -= TotalHeatFlow

                                        Sub3GroupHeatFlows(2, OutputStepIndex, Sub3Group1, Sub3Group2) += CondRValue
                                        Sub3GroupHeatFlows(3, OutputStepIndex, Sub3Group1, Sub3Group2) += TotalHeatFlow
                                        Sub3GroupHeatFlows(2, OutputStepIndex, Sub3Group2, Sub3Group1) += CondRValue
                                        Sub3GroupHeatFlows(3, OutputStepIndex, Sub3Group2, Sub3Group1) -= TotalHeatFlow

                                    ElseIf ThisCond.CondType = "Rk" Then
                                        ' "Rk" conductors use the same radiation formula but go to
                                        ' layers 4 and 5, so they can be shown apart from "R"
                                        ' conductors.
                                        TotalHeatFlow = -CondRValue * SigmaVal * ((TNodeI + Toffset) ^ 4 - (TNodeJ + Toffset) ^ 4)
                                        MajorGroupHeatFlows(4, OutputStepIndex, Branch1, Branch2) += CondRValue
                                        MajorGroupHeatFlows(5, OutputStepIndex, Branch1, Branch2) += TotalHeatFlow
                                        MajorGroupHeatFlows(4, OutputStepIndex, Branch2, Branch1) += CondRValue
                                        MajorGroupHeatFlows(5, OutputStepIndex, Branch2, Branch1) -= TotalHeatFlow

                                        MinorGroupHeatFlows(4, OutputStepIndex, MinorGroup1, MinorGroup2) += CondRValue
                                        MinorGroupHeatFlows(5, OutputStepIndex, MinorGroup1, MinorGroup2) += TotalHeatFlow
                                        MinorGroupHeatFlows(4, OutputStepIndex, MinorGroup2, MinorGroup1) += CondRValue
                                        MinorGroupHeatFlows(5, OutputStepIndex, MinorGroup2, MinorGroup1) -= TotalHeatFlow

                                        SubGroupHeatFlows(4, OutputStepIndex, SubGroup1, SubGroup2) += CondRValue
                                        SubGroupHeatFlows(5, OutputStepIndex, SubGroup1, SubGroup2) += TotalHeatFlow
                                        SubGroupHeatFlows(4, OutputStepIndex, SubGroup2, SubGroup1) += CondRValue
                                        SubGroupHeatFlows(5, OutputStepIndex, SubGroup2, SubGroup1) -= TotalHeatFlow

                                        Sub2GroupHeatFlows(4, OutputStepIndex, Sub2Group1, Sub2Group2) += CondRValue
                                        Sub2GroupHeatFlows(5, OutputStepIndex, Sub2Group1, Sub2Group2) += TotalHeatFlow
                                        Sub2GroupHeatFlows(4, OutputStepIndex, Sub2Group2, Sub2Group1) += CondRValue
                                        Sub2GroupHeatFlows(5, OutputStepIndex, Sub2Group2, Sub2Group1) -= TotalHeatFlow

                                        Sub3GroupHeatFlows(4, OutputStepIndex, Sub3Group1, Sub3Group2) += CondRValue
                                        Sub3GroupHeatFlows(5, OutputStepIndex, Sub3Group1, Sub3Group2) += TotalHeatFlow
                                        Sub3GroupHeatFlows(4, OutputStepIndex, Sub3Group2, Sub3Group1) += CondRValue
                                        Sub3GroupHeatFlows(5, OutputStepIndex, Sub3Group2, Sub3Group1) -= TotalHeatFlow

                                    End If
                                    ' The output slot advances for every flagged step even when
                                    ' CondType matches none of the three types. Such a conductor
                                    ' leaves zeros but keeps the step alignment.
                                    OutputStepIndex = OutputStepIndex + 1

                                End If 'OutputLimit
                            Next
                        End If 'NodeSum <> -1
                        ' The reference is cleared after each conductor, and the next iteration
                        ' assigns a fresh one.
                        ThisCond = Nothing
                    Next

                End If 'TMMNetwork IsNothing

                ' This completion entry is written even when TMMNetwork was absent and no
                ' conductor was processed.
                If Not IsNothing(CoverLogStream) Then
                    CoverLogStream.WriteLine("Completed Making BHF Group HeatFlows")
                    CoverLogStream.Flush()
                End If
            End Sub 'MakeGroupHeatFlows

        End Class
    End Class

End Class
